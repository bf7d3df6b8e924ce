/*
 * Byte codes: zero non-supervised, one single, and eleven, not two, double supervised.
 */
namespace FendaVik.Enums
{
    public enum SupervisionMode : byte
    {
        NonSupervised = 0,
        SingleSupervised = 1,
        DoubleSupervised = 11,
    }
}
