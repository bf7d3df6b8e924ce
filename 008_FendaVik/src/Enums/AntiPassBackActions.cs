/*
 * Byte codes 0 to 3 naming an anti-passback action.
 */
namespace FendaVik.Enums
{
    public enum AntiPassBackActions : byte
    {
        Normal = 0,
        LocalApb = 1,
        AllowOut = 2,
        DeleteUser = 3,
    }
}
