/*
 * Byte codes 0 to 2 for door mode: normal, open, closed.
 */
namespace FendaVik.Enums
{
    public enum DoorModes : byte
    {
        Normal = 0,
        Open = 1,
        Closed = 2,
    }
}
