using System;

namespace FendaVik.Enums
{
    [Flags]
    public enum DoorState : byte
    {
        Locked = 0x00,              // 0 Locked
        UnlockedManually = 0x01,    // 1 Unlocked Manually
        TimedUnlocked = 0x02,       // 2 Timed Unlocked
        LockedManually = 0x04,      // 4 Locked Manually
        ClearMemory = 0x20,         // 32 Control Alarm Memory Clear
        UnlockedByCredential = 0x40,       // 64 Unlocked by Credential
        UnlockedbySchedule = 0x80         // 128 Unlocked by Schedule
    }
}
