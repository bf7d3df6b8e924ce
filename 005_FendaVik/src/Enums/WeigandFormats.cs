/*
 * Flags held in a uint, one bit per card format, so a value can enable several at once: 0x01 |
 * 0x10 gives 0x11, Standard26Bit plus MIFARECSN32Bit; Disabled is zero, with no bits set.
 */
using System;

namespace FendaVik.Enums
{
    [Flags]
    public enum WeigandFormats : uint
    {
        Disabled=0x00,
        Standard26Bit=0x01,
        HIDH10304=0x02,
        HIDH10302=0x04,
        Valvivio36Bit=0x08,
        MIFARECSN32Bit=0x10,
        MIFAREReverseCSN32Bit=0x20,
        MIFARECSN40Bit=0x40,
        MIFAREReverseCSN40Bit=0x80,
        Corporate100035Bit=0x100,
        Corporate100048Bit=0x200,
        University100056Bit=0x400,
        PassthroughLargeCardFormat26To48Bit=0x800,
        PassthroughLargeCardFormat26To48BitWithFirstAndLastParityBitsDropped=0x1000,
        SYMELORIntegratedMode17Bytes=0x2000
    }
}
