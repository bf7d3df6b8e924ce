/*
 * Byte codes 0 and 1 for linking direction between input and time zone.
 */
namespace FendaVik.Enums
{
    public enum InputTimeZoneMode : byte
    {
        TimeZoneToInput = 0,
        InputToTimeZone = 1,
    }
}
