/*
 * Byte codes 0 to 3 naming the card pair dual custody needs.
 */
namespace FendaVik.Enums
{
    public enum DualCustodyMode : byte
    {
        NotAssigned = 0x00,
        AnyTwoCards = 0x01,
        OneSupervisorAndAnyCard = 0x02,
        TwoSupervisorCards = 0x03,
    }
}
