''' <summary>
''' Bits of the modes byte (byte 18) of an 84-byte credential record, as DisasterRecovery reads
''' them back: bit 0 active, bit 2 escort-free, bit 3 lockdown, bit 5 accessibility.
''' </summary>
<Flags>
Friend Enum CredentialModes As Byte
    Active = &H1
    IgnoreAPB = &H4
    IgnoreLockdowm = &H8
    Accessibility = &H20
End Enum

''' <summary>
''' Bits of the others byte (byte 20) of a credential record. Bit 7 makes the first group the
''' temporary group; TempGroupFlag marks that group as active now.
''' </summary>
<Flags>
Friend Enum CredentialOthers As Byte
    TempGroupFlag = &H40
    IsTempGroup = &H80
End Enum

''' <summary>
''' Credential.Type values that are not card formats. 0 to 12 are the card formats of
''' Enums.CredentialType.
''' </summary>
Friend Enum CredentialTypeTypes As Integer
    Code = 13
End Enum
