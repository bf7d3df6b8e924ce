/*
 * Byte codes: zero off, one on, 128 manual on, 255 manual off.
 */
namespace FendaVik.Enums
{
    public enum ScheduleState : byte
    {
        Off = 0,
        On = 1,
        ManualOn = 128,
        ManualOff = 255
    }
}
