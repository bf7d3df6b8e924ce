Namespace Enums
    ''' <summary>
    ''' Licensed features. The values are the LicenseType numbers kept in the SoftwareRegistration
    ''' table.
    ''' </summary>
    Public Enum LicenseType
        kWebClient = 1
        TemporaryGroup = 2
    End Enum

    Public Enum ActiveType
        Any = 0
        Active = 1
        Inactive = 2
    End Enum

    Public Enum CardFormatTypes
        Standard = 0
        Wiegand = 1
    End Enum

    Public Enum CopyBehaviourOptions
        DoNotCopy = 0
        Ignore = 1
        OverwriteEmptySettings = 2
        OverwriteAll = 3
    End Enum

    ''' <summary>
    ''' Credential technologies; the names are parsed from the forms and action parameters.
    ''' </summary>
    Public Enum CredentialType
        CardNumber = 0
        Aurora = 1
        AsureID = 2
        Biometric = 3
        EmergencyInformation = 4
        iCLASS = 5
        PayClass = 6
        PermitCard = 7
        PivClass = 8
        ScramblePAD = 9
        MobileBLE = 12
    End Enum

    Public Enum DateSettings
        DateRange = 0
        NumberOfDays = 1
        Today = 2
    End Enum

    ''' <summary>
    ''' Armed status of a door, floor or lock as the comms service writes it to
    ''' DeviceStatus.ArmedStatus.
    ''' </summary>
    Public Enum DeviceStatus
        Unknown = 0
        Armed = 1
        Disarmed = 2
    End Enum

    Public Enum IOCBType
        Input = 0
        Output = 1
    End Enum

    ''' <summary>
    ''' The names are used as file extensions, so their spelling matters.
    ''' </summary>
    Public Enum ImageExtension
        BMP
        GIF
        HDP
        ICO
        JPE
        JPEG
        JPG
        JxR
        PNG
        TIF
        TIFF
        WDP
    End Enum

    Public Enum ImageType
        Photo = 0
        Signature = 1
    End Enum

    ''' <summary>
    ''' Lockdown state of a panel or lock; the first four values are the ones the comms service
    ''' stores.
    ''' </summary>
    Public Enum LockDownStatus
        NotSupported = 0
        Unknown = 1
        LockedDown = 2
        NotLockedDown = 3
        LockingDown = 4
    End Enum

    Public Enum ReportFilterType
        Site = 0
        Panel = 1
        Door = 2
        Reader = 3
        AuxiliaryOutput = 4
        Input = 5
        IOCB = 6
        Floor = 7
        Partition = 8
        Zone = 9
        Area = 10
        Schedule = 11
        Person = 12
        OptionalField = 13
        TransactionType = 14
    End Enum

    Public Enum ReportFormat
        DataSet = 0
        PDF = 1
        Csv = 2
    End Enum

    ''' <summary>
    ''' Kinds of schedule ([TimeZone].Type).
    ''' </summary>
    Public Enum ScheduleTypes
        DoorSchedule = 0
        Weekly = 1
        EPlex = 2
        Reader = 3
    End Enum

    Public Enum VisitStatus
        Scheduled = 0
        Arrived = 1
        Departed = 2
        Cancelled = 3
    End Enum
End Namespace
