/*
 * Byte codes: zero reverts, one and 255 are manual on and off, 85 and 170 their Ignore forms.
 */
namespace FendaVik.Enums
{
    public enum ScheduleControls:byte
    {
        RevertToRegular = 0,
        ManualOn = 1,
        ManualOnIgnore =85,
        ManualOffIgnore = 170,
        ManualOff = 255
    }
}
