/*
 * Byte codes zero to twelve for reader protocols; Disabled is ten, not zero, while zero, the
 * default value, is Serial.
 */
namespace FendaVik.Enums
{
    public enum ReaderProtocols : byte
    {
        Serial = 0,
        Weigand = 1,
        OSDP = 2,
        OSDPAndWeigand = 3,
        Mifare = 4,
        EMProx = 5,
        iClass = 6,
        Combicard = 7,
        ACS = 8,
        iClassSE = 9,
        Disabled = 10,
        ProxSerial = 11,
        MifarePlusProx = 12
    }
}
