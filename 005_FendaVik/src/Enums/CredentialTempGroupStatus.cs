/*
 * Two high-bit flags in one byte; both set gives 0xC0.
 */
using System;

namespace FendaVik.Enums
{
    [Flags]
    public enum CredentialTempGroupStatus : byte
    {
        TempGroupActive = 0x40,
        HasTempGroup = 0x80
    }
}
