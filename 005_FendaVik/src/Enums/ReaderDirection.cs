/*
 * Byte codes for reader direction: zero is In, one is Out.
 */
namespace FendaVik.Enums
{
    public enum ReaderDirection : byte
    {
        In=0,
        Out=1        
    }
}
