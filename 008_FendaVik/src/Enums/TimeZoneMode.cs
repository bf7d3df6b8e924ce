/*
 * Byte codes 0 to 2: card or keypad, card only, or both.
 */
namespace FendaVik.Enums
{
    public enum TimeZoneMode : byte
    {
        CardOrKeypad = 0,
        CardOnly = 1,
        CardAndKeypad = 2,
    }
}
