/*
 * Credential status bit flags in one byte; values combine, so PersonActive plus ActiveInACU gives
 * 0x0C.
 */
using System;

namespace FendaVik.Enums
{
    [Flags]
    public enum CredentialStatus : byte
    {
        LockdownAccess = 0x01,
        TempWithNoTempGroup = 0x02,
        ActiveInACU = 0x04,
        PersonActive = 0x08,
        Accessibility = 0x20,
        AntiPassbackOut = 0x40,
        AntiPassbackIn = 0x80,
    }
}
