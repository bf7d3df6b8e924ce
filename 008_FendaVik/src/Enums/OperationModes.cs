/*
 * Byte codes 0 to 7 naming which card, finger and PIN combination is required.
 */
namespace FendaVik.Enums
{
    public enum OperationModes : byte
    {
        CardOnly = 0,
        CardPlusFingerTmpOnCard = 1,
        FingerOnlySensorOn = 2,
        CardPlusFingerTmpOnDevice = 3,
        CardPlusPin = 4,
        CardPlusFingerPlusPin = 5,
        PinOrFinger = 6,
        FingerOnly = 7,
    }
}
