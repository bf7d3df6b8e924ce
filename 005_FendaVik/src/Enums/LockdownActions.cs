/*
 * Byte codes to enable (128) or disable (255); zero, the default value, is unnamed.
 */
namespace FendaVik.Enums
{
    public enum LockdownActions : byte
    {
        Enable = 128,
        Disable = 255
    }
}
