/*
 * Numeric order differs from the names: V2 is 0x00 and V1 is 0x01.
 */
namespace FendaVik.Enums
{
    public enum CommunicationProtocols : byte
    {
        V2 = 0x00,
        V1 = 0x01,
        V3 = 0x02
    }
}
