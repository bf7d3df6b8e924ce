/*
 * Byte codes 0x01, 0x02, 0x04, one bit each, for authentication mode.
 */
namespace FendaVik.Enums
{
    public enum AuthenticationModes : byte
    {
        Off = 0x01,
        CSN = 0x02,
        NegativeAccessList = 0x04,
    }
}
