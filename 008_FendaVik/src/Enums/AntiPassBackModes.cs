/*
 * Byte codes 0 to 2 for anti-passback mode: none, soft, hard.
 */
namespace FendaVik.Enums
{
    public enum AntiPassBackModes : byte
    {
        No = 0,
        Soft = 1,
        Hard = 2,
    }
}
