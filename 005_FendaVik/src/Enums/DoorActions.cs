namespace FendaVik.Enums
{
    public enum DoorActions : byte
    {
        NoAction = 0x00,   //Not Applicable
        Normal = 0x01,     //Normal (cancel any previous command)
        Close = 0x02,      //Close door (lock door)
        Open = 0x03,       //Open door (unlock)
        ManuallyLocked = 0x04  //Door Locked Manually
    }
}
