/*
 * Byte codes: zero is Inactive, one is Byte4, two is Byte8.
 */
namespace FendaVik.Enums
{
    public enum PINActiveModes : byte
    {
        Inactive = 0,
        Byte4 = 1,
        Byte8 = 2
    }
}
