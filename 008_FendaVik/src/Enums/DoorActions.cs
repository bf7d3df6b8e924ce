/*
 * Byte codes 0 to 3 for a door action; 0 means none.
 */
namespace FendaVik.Enums
{
    public enum DoorActions : byte
    {
        NoAction = 0,
        Normal = 0x01,
        Close = 0x02,
        Open = 0x03,
    }
}
