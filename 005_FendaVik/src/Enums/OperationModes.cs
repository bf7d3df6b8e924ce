/*
 * Byte codes zero to seven for modes that combine card, finger and PIN; zero, the default value,
 * is CardOnly.
 */
namespace FendaVik.Enums
{
    public enum OperationModes : byte
    {
        CardOnly = 0x00,
        CardPlusFingerTmpOnCard = 0x01,
        FingerOnlySensorOn = 0x02,
        CardPlusFingerTmpOnDevice = 0x03,
        CardPlusPin = 0x04,
        CardPlusFingerPlusPin = 0x05,
        PinOrFinger=0x06,
        FingerOnly=0x07
    }
}
