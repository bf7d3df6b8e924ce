/*
 * Byte codes for supervision; double supervision is 0x0B, not 0x02.
 */
namespace FendaVik.Enums
{
    public enum SupervisionMode : byte
    {
        NonSupervised = 0x00,
        SingleSupervised = 0x01,
        DoubleSupervised = 0x0B,
    }
}
