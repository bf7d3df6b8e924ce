namespace FendaVik.Enums
{
    public enum IOActions : byte
    {            
        NoAction =0x00,
        Normal = 0x01,  //Normal (cancel any previous command)            
        Open = 0x02,    //Active (ACTIVE BY DEFAULT UNLESS SPECIFIED DIFFERENTLY ON THE BOARD)              
        Close = 0x03,   //De-Active (DE-ACTIVE BY DEFAULT UNLESS SPECIFIED DIFFERENTLY ON THE BOARD) 
        OpenForDuration = 0x04,//Active for duration
    }
}
