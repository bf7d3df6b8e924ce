/*
 * Byte result codes for a file upload: one is success, two to four errors.
 */
namespace FendaVik.Enums
{
    public enum FileUploadStatus : byte
    {
        Success = 0x01,
        FileWriteError = 0x02,
        FileIntegrityError = 0x03,
        FileOpeningError = 0x04
    }
}
