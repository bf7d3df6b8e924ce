/*
 * Byte codes for protocol versions: V2 is 0, V1 is 1, V3 is 2.
 */
namespace FendaVik.Enums
{
    public enum CommunicationProtocols : byte
    {
        V2 = 0,
        V1 = 1,
        V3 = 2,
    }
}
