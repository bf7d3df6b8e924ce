/*
 * Anti-passback modes; each non-zero value occupies one high bit.
 */
namespace FendaVik.Enums
{
    public enum AntiPassBackModes : byte
    {
        Hard = 0x00,
        HardWithSoftInCommsFail = 0x20,
        Timed = 0x40,
        Soft = 0x80
    }
}
