/*
 * Byte markers for a file upload's first, middle and last packets; Final is 0xff.
 */
namespace FendaVik.Enums
{
    public enum FileUploadPacketTypes : byte
    {
        Initial =0x01,
        Intermediate = 0x02,
        Final = 0xff
    }
}
