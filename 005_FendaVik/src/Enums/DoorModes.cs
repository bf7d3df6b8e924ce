namespace FendaVik.Enums
{
    public enum DoorModes : byte
    {
        Normal = 0x00,  // on normal mode, door leaf sensor could lock door(momentary lock ) and send out door alarm control if applicable          
        Open = 0x01,    // on open mode, door leaf sensor will not lock door (unlocked), and will not send any door alarm control
        Closed = 0x02   // on closed moded, door leaf sensor will not lock door (locked), and will not send any door alarm control     
    }
}
