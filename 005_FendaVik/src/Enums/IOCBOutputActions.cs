/*
 * Byte codes one to four for output actions; zero, the default value, is unnamed.
 */
namespace FendaVik.Enums
{
    public enum IOCBOutputActions : byte
    {
        Normal=1,
        ToggleOff=2,
        ToggleOn=3,
        Pulse=4
    }
}
