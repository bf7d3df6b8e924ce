/*
 * Byte codes for message kinds, numbered from one; zero is unnamed.
 */
namespace FendaVik.Enums
{
    public enum DataTypes : byte
    {
        Request= 1,
        Response = 2,
        NotSupported = 3
    }
}
