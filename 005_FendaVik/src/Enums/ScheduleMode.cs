/*
 * Byte codes zero to two: CardOrKeypad, CardOnly, then CardAndKeypad.
 */
namespace FendaVik.Enums
{
    public enum ScheduleMode : byte
    {
        CardOrKeypad = 0,
        CardOnly = 1,
        CardAndKeypad = 2,
    }
}
