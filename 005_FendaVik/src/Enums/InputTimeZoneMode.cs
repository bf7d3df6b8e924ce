/*
 * Two codes with implicit values: TimeZoneToInput is zero, InputToTimeZone is one.
 */
namespace FendaVik.Enums
{
    public enum InputTimeZoneMode : byte
    {
        TimeZoneToInput,
        InputToTimeZone
    }
}
