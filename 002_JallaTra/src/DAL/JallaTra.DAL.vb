' Maps database column kinds onto System.Data.DbType values, with Image and Timestamp both taking
' the Binary value. It also lists credential formats, which take 0 to 12 by their position.
Namespace DAL

    Public Enum DbDataType As Integer
        Bit = DbType.Boolean
        DateTime = DbType.DateTime
        [Decimal] = DbType.Decimal
        Image = DbType.Binary
        Int = DbType.Int32
        [Long] = DbType.Int64
        NVarChar = DbType.String
        Structured = 202
        Timestamp = DbType.Binary
        UniqueIdentifier = DbType.Guid
    End Enum

    Public Enum CredentialType
        Valvivio
        Corporate1000
        LargeCardDecimal
        LargeCardHex
        Standard26
        H10304
        OEM20Bit
        OEM24Bit
        SymelorIntegratedCredential17Byte
        Corporate100048
        H10302
        SymelorUID
        MobileBLE
    End Enum

End Namespace
