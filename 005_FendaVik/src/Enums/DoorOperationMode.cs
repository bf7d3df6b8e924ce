/*
 * Six byte codes, 0x00 to 0x05, for whether a door unlocks, shunts its contact, uses RTE or
 * relocks; zero, the default value, unlocks and shunts.
 */
namespace FendaVik.Enums
{
    public enum DoorOperationMode : byte
    {
        UnlocksDoorAndShuntsDoorContact = 0x00,
        ShuntsDoorContactOnly = 0x01,
        FreeEgressDoorHeldOpenAlarmOnly = 0x02,
        UnlocksDoorAndShuntsDoorContactNoRTE =0x03,
        ShuntsDoorContactOnlyNoRTE = 0x04, 
        UnlocksDoorAndShuntsDoorContactNoRelock = 0x05,
    }
}
