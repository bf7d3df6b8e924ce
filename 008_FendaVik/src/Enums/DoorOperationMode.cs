/*
 * Byte codes 0 to 5; each name tells which unlock, contact-shunt, RTE and relock behaviour
 * applies.
 */
namespace FendaVik.Enums
{
    public enum DoorOperationMode : byte
    {
        UnlocksDoorAndShuntsDoorContact = 0,
        ShuntsDoorContactOnly = 1,
        FreeEgressDoorHeldOpenAlarmOnly = 2,
        UnlocksDoorAndShuntsDoorContactNoRTE = 3,
        ShuntsDoorContactOnlyNoRTE = 4,
        UnlocksDoorAndShuntsDoorContactNoRelock = 5,
    }
}
