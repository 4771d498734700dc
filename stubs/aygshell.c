/* Stand-in for the phone's aygshell: the ringer setting of SndSetSound/SndGetSound, kept as
   RingerSoundType in the device state file (devicestate.h), 0 (ring) where it was never set. */
#include "devicestate.h"

typedef struct {
    char szPathName[260];
    char szDisplayName[260];
    int sstType;
} SNDFILEINFO;

unsigned int SndSetSound(int soundEvent, SNDFILEINFO *info, int suppressUI)
{
    return device_state_write("RingerSoundType", info->sstType) ? 0 : 1;
}

unsigned int SndGetSound(int soundEvent, SNDFILEINFO *info)
{
    memset(info, 0, sizeof *info);
    info->sstType = device_state_read("RingerSoundType", 0);
    return 0;
}
