/*
 * One-byte codes for anti-passback actions, numbered 0 to 3.
 */
namespace FendaVik.Enums
{
    public enum AntiPassBackActions : byte
    {
        Normal = 0x00,
        LocalApb = 0x01,
        AllowOut = 0x02,
        DeleteUser = 0x03
    }
}
