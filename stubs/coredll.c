/* Stand-in for the phone's coredll: the calls the widgets declare, answered from this machine and the
   device state file (devicestate.h). */
#include "devicestate.h"

typedef struct {
    unsigned char ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1;
    int BatteryLifeTime, BatteryFullLifeTime;
    unsigned char Reserved2, BackupBatteryFlag, BackupBatteryLifePercent, Reserved3;
    int BackupBatteryLifeTime, BackupBatteryFullLifeTime;
} SYSTEM_POWER_STATUS_EX;

/* Battery percentage and mains power from BatteryLifePercent and ACLineStatus, read anew on every
   call whatever fUpdate asks. */
int GetSystemPowerStatusEx(SYSTEM_POWER_STATUS_EX *sps, int fUpdate)
{
    memset(sps, 0, sizeof *sps);
    sps->BatteryLifePercent = (unsigned char)device_state_read("BatteryLifePercent", 100);
    sps->ACLineStatus = (unsigned char)device_state_read("ACLineStatus", 0);
    sps->BatteryLifeTime = sps->BatteryFullLifeTime = -1;
    return 1;
}

typedef struct {
    unsigned int dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys, dwTotalPageFile, dwAvailPageFile, dwTotalVirtual, dwAvailVirtual;
} MEMORYSTATUS;

/* This machine's memory from /proc/meminfo. The phone's fields are 32 bits wide, so the sizes are
   scaled down together (the share in use stays this machine's) until the total fits in 31 bits. */
void GlobalMemoryStatus(MEMORYSTATUS *ms)
{
    FILE *f = fopen("/proc/meminfo", "r");
    char line[256];
    unsigned long long total = 0, avail = 0, kb;
    memset(ms, 0, sizeof *ms);
    ms->dwLength = sizeof *ms;
    if (!f) return;
    while (fgets(line, sizeof line, f)) {
        if (sscanf(line, "MemTotal: %llu kB", &kb) == 1) total = kb * 1024;
        if (sscanf(line, "MemAvailable: %llu kB", &kb) == 1) avail = kb * 1024;
    }
    fclose(f);
    if (total) ms->dwMemoryLoad = (unsigned int)((total - avail) * 100 / total);
    while (total > 0x7fffffffULL) { total /= 2; avail /= 2; }
    ms->dwTotalPhys = (unsigned int)total;
    ms->dwAvailPhys = (unsigned int)avail;
}

/* There are no phone windows here: every window title is empty. */
int GetWindowTextLength(void *hwnd) { return 0; }

int GetWindowText(void *hwnd, char *text, int max)
{
    if (max > 0) text[0] = 0;
    return 0;
}

/* Nor phone program icons: no icon is found. */
int ExtractIconEx(const char *file, int index, void **large, void **small, int count) { return 0; }
