/*
 * Byte codes zero for normal, 128 to arm and 255 to disarm, matching InputActions.
 */
namespace FendaVik.Enums
{
    public enum IOCBInputActions : byte
    {
        Normal = 0,
        Arm = 128,
        Disarm = 255
    }
}
