using System;

namespace FendaVik.Enums
{
    [Flags]
    public enum Privileges : byte
    {
        EnableDate = 0x01,      //b0     EnableDate
        ExpiryDate = 0x02,      //b1     ExpiryDate
        ScheduleBypass = 0x20,  //b5     Schedule Bypass
        AntiPassback = 0x40,    //b6     Anti-Passback Enable
        BioBypass = 0x80        //b7     Biobypass
    }

}
