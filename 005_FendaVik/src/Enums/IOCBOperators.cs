/*
 * Byte codes zero to three: NotUsed, Or, And and RTE, in that order.
 */
namespace FendaVik.Enums
{
    public enum IOCBOperators : byte
    {
        NotUsed=0,
        Or=1,
        And=2,
        RTE=3
    }
}
