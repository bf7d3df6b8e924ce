/*
 * Byte codes for device types, each value matching its version number.
 */
namespace FendaVik.Enums
{
    public enum DeviceTypes : byte
    {
        V2 = 0x02,
        V3 = 0x03,
        V4 = 0x04,
    }
}
