/*
 * Flags set of card formats as uint bits, one bit per member, with Custom at bit 27 and Disabled
 * as 0; combine with | and test with &.
 */
using System;

namespace FendaVik.Enums
{
    [Flags]
    public enum WeigandFormats : UInt32
    {
        Disabled = 0U,
        Standard26Bit = 1U,
        Bit32 = 2U,
        Bit34 = 4U,
        Keyscan36Bit = 8U,
        Bit50 = 16U,
        Bit178 = 32U,
        Corporate100035Bit = 64U,
        Corporate100048Bit = 128U,
        LargeCardDecimal = 256U,
        LargeCardHEX = 512U,
        HIDH10302 = 1024U,
        HIDH10304 = 2048U,
        OEM20Bit = 4096U,
        OEM24Bit = 8192U,
        KABAUID = 16384U,
        Custom = 134217728U
    }
}
