/* Stand-in for the phone's coredll: the calls the widgets declare, answered from this machine and the
   device state file (devicestate.h). */
#include "devicestate.h"

typedef struct {
    unsigned char ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1;
    int BatteryLifeTime, BatteryFullLifeTime;
    unsigned char Reserved2, BackupBatteryFlag, BackupBatteryLifePercent, Reserved3;
    int BackupBatteryLifeTime, BackupBatteryFullLifeTime;
} SYSTEM_POWER_STATUS_EX;

/* Battery percentage and mains power from BatteryLifePercent and ACLineStatus. */
int GetSystemPowerStatusEx(SYSTEM_POWER_STATUS_EX *sps)
{
    memset(sps, 0, sizeof *sps);
    sps->BatteryLifePercent = (unsigned char)device_state_read("BatteryLifePercent", 100);
    sps->ACLineStatus = (unsigned char)device_state_read("ACLineStatus", 0);
    sps->BatteryLifeTime = sps->BatteryFullLifeTime = -1;
    return 1;
}
