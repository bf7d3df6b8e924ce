' Declares the numeric codes used for lift-protocol messages, panel commands and packages,
' credential formats, statuses and response codes. A member with no explicit value takes the next
' integer after the one before it. Inserting or reordering such members therefore changes the
' numbers of every implicit member after them. Several enums mix implicit and explicit values.
' Some reuse a member name with a different number from another enum, so a value does not keep its
' meaning when cast from one enum to another.
Namespace Enums

    ''' <summary>
    ''' Identifiers fall in three hexadecimal bands: &amp;H8000–&amp;H8008, &amp;H9001–&amp;H9002
    ''' and &amp;HA000–&amp;HA003. Zero marks an unset identifier.
    ''' </summary>
    Friend Enum ApplicationID As Integer
        APP_UNDEFINED = 0
        APP_DESTINATION_CALL = &H8000
        APP_PARAMETER_STORAGE = &H8001
        APP_ACCESS_CONTROL = &H8002
        APP_KMP = &H8004
        APP_EMC_TCP = &H8005
        APP_DISCOVERY_PROTOCOL = &H8007

        APP_SERVICE_TOOL = &H8008
        APP_DRIVE_SIM = &H9001
        APP_DBG_CLIENT = &H9002
        APP_GROUP_LIFT_PROTOCOL = &HA000
        APP_CALL_GIVING = &HA001
        APP_GC_TEST_TOOLS = &HA002
        APP_SIMULATOR_PROTOCOL = &HA003
    End Enum
    ''' <summary>
    ''' Values 1 through 11 run without gaps, but the last two jump to 102 and 150, so a range check
    ''' on 1 to 11 leaves them out.
    ''' </summary>
    Friend Enum ApplicationMessageType As Integer
        DOP_GLOBAL_DEFAULT_MASK = 1
        COP_GLOBAL_DEFAULT_MASK = 2
        DOP_DEFAULT_MASK = 3
        OPEN_DOP = 4
        COP_DEFAULT_MASK = 5
        OPEN_COP = 6
        DOP_CLOSED = 7
        COP_CLOSED = 8
        DOP_MESSAGE = 9
        DOP_DEFAULT_MASK_WITH_CALL_TYPES = 10
        OPEN_DOP_WITH_CALL_TYPES = 11
        DISCONNECT = 102
        STATUS_RESPONSE = 150
    End Enum

    ''' <summary>
    ''' Numbering restarts at 1 apart from the message types above. A value such as 3 means
    ''' identification data here but the DOP default mask there.
    ''' </summary>
    Friend Enum ApplicationMessageTypeRCGIF As Integer
        DESTINATION_CALL = 1      ' Destination call
        YOUR_TRANSPORTATION = 2      ' Your transportation
        IDENTIFICATION_DATA = 3      ' Identification data
        VALIDATE_PIN_CODE = 4      ' Validate pin code
        PIN_CODE_VALIDATION = 5      ' Pin code validation
        SET_DOP_LOCKING_STATE = 6      ' Set DOP locking state
        ACCEPT_ONE_CALL = 7      ' Accept one call
        OSS_REQUEST = 8      ' OSS request
        OSS_RESPONSE = 9      ' OSS response
    End Enum

    ''' <summary>
    ''' KONE access type of a destination call.
    ''' </summary>
    Friend Enum AccessType As Integer
        ''' <summary>
        ''' This is the only member and it starts at 1, so a default-initialized field of this type
        ''' holds 0, which has no name.
        ''' </summary>
        ONBOARD_ACCESS = 1
    End Enum

    ''' <summary>
    ''' KONE DOP configuration message types, sent as a 2-byte value. The map request goes in the
    ''' field where Open_DOPCOP sends 10000; the capture with Open_DOP_CallType shows 10 27 there.
    ''' </summary>
    Friend Enum ACMS_3_DOPConfigurationMsgType As Integer
        ACMS3_DCMT_HAS_COP_CALL_TYPE = 1
        ''' <summary>
        ''' 10000 is &amp;H2710, so as a 2-byte value it reads 27 10 with the high byte first and 10
        ''' 27 with the low byte first. The value 1 reads 00 01 or 01 00.
        ''' </summary>
        ACMS3_DOP_SET_BEHAVIOUR_ACCORDING_TO_MAP_REQUEST = 10000
    End Enum

    ''' <summary>
    ''' Zero is Unknown, so a status that was never set reads as unknown rather than armed or
    ''' disarmed.
    ''' </summary>
    Friend Enum ArmedStatus As Integer
        Unknown = 0
        Armed = 1
        Disarmed = 2
    End Enum

    ''' <summary>
    ''' Unknown is 0 here as well, and the real reasons run 1 to 6 without gaps.
    ''' </summary>
    Friend Enum ArmedStatusReason As Integer
        Unknown = 0
        Both = 1
        Manual = 2
        Auto = 3
        Timed = 4
        Normal = 5
        Pulse = 6
    End Enum

    ''' <summary>
    ''' How the service reaches a panel: 0 opens its serial port, 1 its network port.
    ''' </summary>
    Friend Enum ConnectionType As Integer
        COM = 0
        NIC = 1
    End Enum

    ''' <summary>
    ''' The value 10 leaves 2 through 9 unused, so a new kind can take one of those without
    ''' clashing.
    ''' </summary>
    Public Enum CommsType
        Regular = 0
        Reverse = 1
        VirtualElevator = 10
    End Enum

    ''' <summary>
    ''' These are the same names and numbers as the public credential enum in the DAL namespace,
    ''' where the members get 0 to 12 implicitly by position. A member added or reordered in one
    ''' enum must be matched in the other for an integer to name the same format in both.
    ''' </summary>
    Friend Enum CredentialType As Integer
        Valvivio = 0
        Corporate1000 = 1
        LargeCardDecimal = 2
        LargeCardHex = 3
        Standard26 = 4
        H10304 = 5
        OEM20Bit = 6
        OEM24Bit = 7
        SymelorIntegratedCredential17Byte = 8
        Corporate100048 = 9
        H10302 = 10
        SymelorUID = 11
        MobileBLE = 12
    End Enum

    ''' <summary>
    ''' This is a flags enum stored in a byte. Front Or Rear gives &amp;H3 for both sides, and a
    ''' side is tested with And: &amp;H3 And Rear gives &amp;H2, which is non-zero.
    ''' </summary>
    <Flags>
    Public Enum TKESides As Byte
        Front = &H1
        Rear = &H2
    End Enum

    ''' <summary>
    ''' Members up to DEDCardSwipe take 0 through 9 by position, so inserting a member among them
    ''' renumbers the rest. The two PIN-entry members are fixed at &amp;H82 and &amp;H83 and do not
    ''' move.
    ''' </summary>
    Public Enum TKECommands
        Heartbeat
        ACKNAK
        ESStatus
        ESConfiguration
        CardSwipe
        PinEntry
        DispatchEvent
        RegisterCall
        ESEvent
        DEDCardSwipe

        ImsPinEntryRequest = &H82
        ImsPinEntryResponse = &H83
    End Enum

    ''' <summary>
    ''' Normal is 0, so the default call type is a normal call.
    ''' </summary>
    Friend Enum DestinationCallType As Integer
        Normal = 0
        Handicap = 1
        Priority = 2
        Empty_Car = 3
        Space_Allocation = 4
    End Enum

    Friend Enum DeviceStatus As Integer
        Unknown = 0
        Shunt = 1
        Alarm = 2
        Warning = 3
        Normal = 4
    End Enum

    ''' <summary>
    ''' Reason codes run 0 to 5, and 0 covers any reason not listed.
    ''' </summary>
    Friend Enum DisconnectReason As Integer
        Unknown_Reason = 0
        Host_Shutting_Down = 1
        Session_End = 2
        No_Heartbeat = 3
        Too_Many_Invalid_Messages = 4
        Bandwidth_Abuse = 5

    End Enum

    ''' <summary>
    ''' The zero value is NotSupported, not Unknown, so a status left unset reads as not supported.
    ''' </summary>
    Friend Enum LockdownStatus As Integer
        NotSupported = 0
        Unknown = 1
        LockedDown = 2
        NotLockedDown = 3
    End Enum


    ''' <summary>
    ''' RecordOnly is 1 and Disabled is 2 here, but they are 2 and 3 in the transaction status enum,
    ''' so casting between the two enums does not keep the names.
    ''' </summary>
    Friend Enum LoggingFilterType As Integer
        Standard = 0
        RecordOnly = 1
        Disabled = 2
    End Enum

    Friend Enum MaskType As Integer
        DOP = 0
        COP = 1
    End Enum

    ''' <summary>
    ''' Zero is undefined, which is what an unset byte-order field holds.
    ''' </summary>
    Friend Enum MessageOrder As Integer
        BYTE_ORDER_BIG_ENDIAN = &H80
        BYTE_ORDER_LITTLE_ENDIAN = &H81
        BYTE_ORDER_UNDEFINED = &H0
    End Enum

    ''' <summary>
    ''' Message types sit in the same &amp;H8000 and &amp;HA000 bands as the application
    ''' identifiers.
    ''' </summary>
    Friend Enum MessageType As Integer
        MSG_UNDEFINED = 0
        MSG_DESTINATION_CALL = &H8000

        MSG_PARAMETER_STORAGE = &H8001
        ''' <summary>
        ''' This enum shares &amp;H8000, &amp;H8001, &amp;H8004 and &amp;H8005 with the application
        ''' identifiers. The heartbeat takes &amp;H8002, which is access control there, and access
        ''' control moves to &amp;H8003, so the two enums do not map one to one.
        ''' </summary>
        MSG_HEARTBEAT = &H8002
        MSG_ACCESS_CONTROL = &H8003

        MSG_KMP = &H8004
        MSG_EMC_TCP = &H8005

        MSG_VERSION_NEGOATION = &HA000
        MSG_EMC_TEST_TOOL = &HA001
    End Enum

    ''' <summary>
    ''' Every command code fits in one byte, the highest being &amp;HE1. They are listed out of
    ''' numeric order, for example GO_OFFLINE &amp;H84 comes before DGA_GO_ONLINE &amp;H7A, so a new
    ''' code must be checked against every value, not just its neighbours.
    ''' </summary>
    Friend Enum OptCodes As Integer
        Verify_Data = &H0
        TRANS_REQ = &H8
        DOWNLOAD_TO_ACU = &H16
        CANCEL_DATA = &H18
        gcWhoAreYou = &H23
        VOID_CARDS = &H25
        WHOTARE_NETWORK = &H26
        Reset_AnitPass = &H30
        ENABLE_CARDS = &H38
        UPLOAD_FROM_ACU = &H49
        ALARM_ACK = &H51
        GO_ONLINEKEPP = &H72                '"r"
        GO_ONLINE = &H73                    '"s"
        SWITCH_UNIT = &H74
        ALARM_REQ = &H76
        Go_ONLINE_LOW = &H77
        CHECK_STATUS_LOW = &H78
        GO_OFFLINE = &H84
        DGA_GO_ONLINE = &H7A
        CHECK_STATUS = &H90
        DGA_CHECK_STATUS = &H9F
        TRANS_ACK = &H95
        SYNC_CLOCK = &H98
        TRIGGER_CARDCOUNT = &H9B
        TOGGLE_LD = &H9C
        Set_Panel_Inputs = &HE1             'IOCB output toggle/pulse
    End Enum

    ''' <summary>
    ''' Values are numbered 0 to 17 without gaps in the declared order, with Unknown as 0.
    ''' </summary>
    Friend Enum OutputModuleTypes As Integer
        Unknown = 0
        TransactionType = 1
        TimeStamp = 2
        DeviceID = 3
        DeviceNumber = 4
        DeviceName = 5
        PanelID = 6
        PanelName = 7
        SiteID = 8
        SiteCustomID = 9
        SiteName = 10
        CredentialID = 11
        CredentialNumber = 12
        PersonID = 13
        PersonCustomID = 14
        GivenName = 15
        Surname = 16
        Email = 17
    End Enum

    ''' <summary>
    ''' The values match the standard ASCII control characters of the same names.
    ''' </summary>
    Friend Enum PackageCodes As Integer
        DLE = &H10
        STX = &H2
        ETX = &H3
        ACK = &H6
    End Enum

    ''' <summary>
    ''' These are declared out of numeric order. By value the sequence is NewPackage 1, Successful
    ''' 10, Failed 20, Processing 30, so a comparison such as greater than Successful selects Failed
    ''' and Processing.
    ''' </summary>
    Friend Enum PackageStatus As Integer
        NewPackage = 1
        Failed = 20
        Successful = 10
        Processing = 30
    End Enum

    ''' <summary>
    ''' Members up to InputAccessDenied take 0 through 93 by position, so inserting or removing one
    ''' renumbers every later implicit member.
    ''' </summary>
    Friend Enum PackageType As Integer
        DOOR_LOCK
        DOOR_UNLOCK
        DOOR_PULSE
        DOOR_LOCK_ALL
        DOOR_UNLOCK_ALL
        DOOR_STATUS
        AUXOUTPUT_STATUS
        AUXOUTPUT_UPDATESTATUS
        SETPANEL_TIME_OLD
        SETPANEL_TIME
        SETPANEL_ACUNAME
        SETPANEL_MASTERPIN
        SETPANEL_DOORNAMES
        SETPANEL_AUXINPUTNAMES
        SETPANEL_SUPINPUTNAMES
        SETPANEL_READERNAMES
        DOOR_LOCK_ALL_PANELS
        DOOR_UNLOCK_ALL_PANELS
        SETPANEL_AUXOUTPUTNAMES
        SETPANEL_DOORTIMER1
        SETPANEL_DOORTIMER2
        SETPANEL_DOORTIMER3
        SETPANEL_HOLIDAYS
        SETPANEL_AUXOUTPUTAUXINPUT
        SETPANEL_AUXOUTPUTSUPINPUT
        SETPANEL_AUXOUTPUTDOORALARMS
        SETPANEL_READERINFO
        SETPANEL_DAYLIGHT
        SETPANEL_AUTODIALCOMMAND
        SETPANEL_AUTOCOLLECTACTIVITIES
        SETPANEL_FACILITYCODES
        SETPANEL_AUXOUTPUTPOWERFAILURE
        SETPANEL_ASSIGNOUTPUTREADERKEYPAD
        SETPANEL_SETREADERACCESSMODES
        SETPANEL_NEWPASSWORD
        CARD_INOUTSTATUS
        AI_STATUS
        SI_STATUS
        TZ_STATUS
        SETPANEL_GROUPUPDATE
        SETPANEL_TZ
        SETPANEL_TZAI
        SETPANEL_TZAO
        SETPANEL_TZDOORS
        SETPANEL_TZSI
        SETPANEL_TZREADERS
        SETPANEL_ELVTZ
        SETPANEL_ELVTZFLOORS
        SETPANEL_UPLOADALLCARDS
        SETPANEL_UPLOADCHANGEDCARDS
        DOORALARM_STATUS
        AUXINPUT_STATUS
        SUPERINPUT_STATUS
        CLIENTTEST_PANELS
        CHECKCOMM_SERVERSTATUS
        RESETAP_STATUS
        SETPANEL_TZALL
        SETPANEL_ELVTZALL
        SETPANEL_DOORTIMER4
        SETPANEL_DOORTIMER5
        SETPANEL_AUXOUTPUTDOORALARMS2
        READERACCESS_STATUS
        DMA_DATA_REQUEST
        RESET_TRANSACTION_POINTERS
        READERDIAG_ENTRY
        DOOR_TIMEDUNLOCK
        LOCKER_STATUS
        LOCKER_SHUNTSTATUS
        IOCBOUTPUT_STATUS
        IOCBINPUT_STATUS
        SDIM_STATUS
        VIEWMEMORY
        VIEWMEMORYLOOPBACK
        PULSE_IOCBOUTPUT
        SETPANEL_TZALLDELETE
        SETPANEL_ELVTZALLDELETE
        DOORALARM_STATUSR11
        SETPANEL_ELVTZFLOORSMANUAL
        TOGGLE_TZON
        TOGGLE_TZOFF
        CLEAR_PARKINGCOUNTERS
        SET_PARKINGCOUNTERS
        PULSE_BRKS
        PULSE_BRKSDENIED
        ELV_FLOOR_SECURE
        ELV_FLOOR_UNSECURE
        GETCARD_COUNT
        WatchDog
        JumperSettings
        MemoryViewer
        TOGGLE_LDON
        TOGGLE_LDOFF
        SetAntiPassBackResetTimer
        InputAccessDenied
        ''' <summary>
        ''' Explicit values begin at 100, leaving 94 to 99 free. Appending more than six implicit
        ''' members before this line would collide with this value.
        ''' </summary>
        SETPANEL_Version = 100
        CallbackTime = 131
        Arm_Partition = 203
        Disarm_Partition = 204
        Arm_Area = 401
        Disarm_Area = 402
        ''' <summary>
        ''' The explicit values are not in numeric order: 300 to 303, 310 and 320 come after 401 and
        ''' 402, so check all of them before adding one.
        ''' </summary>
        KONE_Specific_Connected_Mask = 300
        KONE_Specific_Disconnected_Mask = 301
        KONE_Global_Connected_Mask = 302
        KONE_Global_Disconnected_Mask = 303
        TKE_Register_Call = 310
        UpdateReaderSDAC = 320

    End Enum

    ''' <summary>
    ''' Every number from 0 to 21 is used once, though not in declared order, and one more member
    ''' sits at 50. A new type must avoid all of these.
    ''' </summary>
    Friend Enum PanelType
        CA8000 = 0
        CA4000 = 1
        CA200 = 2
        CA100 = 3
        CA8WLS = 10
        CA150WLN = 12
        EC1000 = 4
        EC2000 = 5
        DSCPC1616 = 6
        DSCPC1832 = 7
        DSCPC1864 = 8
        DSCMaxsys = 9
        DMPXR550 = 11
        CA150EVKX = 13
        CA150EVTX = 14
        Schindler = 50
        KC2A = 15
        KC4A = 16
        KC8A = 17
        SDAC = 18
        ' No query loads these types: IP150 only bounds the IOCB test (types below it run it), and the
        ' R controllers are read without a version check in Credential.CheckIfCardCountDownEnabled.
        IP150 = 19
        Type2000R = 20
        Type8000R = 21
    End Enum

    ''' <summary>
    ''' Backup_Group is 1 here but 9 in the next enum, so the two sets of response codes cannot be
    ''' cast into each other.
    ''' </summary>
    Friend Enum ResponseCode As Integer
        Okay = 0
        Backup_Group = 1
        Illegal_DOP_ID = 2
        Illegal_DOP_Floor = 3
        Illegal_Number_of_Floors = 4
        Illegal_Timeout = 5
        Illegal_Number_of_Calls = 6
        Illegal_System_State = 7
        Illegal_Value = 8
        Message_Not_Accepted = 9
    End Enum

    ''' <summary>
    ''' Codes run 0 to 9, then a second block runs 50 to 56.
    ''' </summary>
    Friend Enum ResponseCodeRCGIF As Integer
        NoError = 0
        Floor_Does_Not_Exist = 1
        Enter_Is_Not_Pressed = 2
        Floor_Is_Locked = 3
        Floor_Is_Not_Specified = 4
        Call_Is_Given_To_The_Same_Floor = 5
        Communication_Failure = 6
        Please_Wait = 7
        Cannot_Serve_Now = 8
        Backup_Group = 9
        Terminal_Is_Not_In_Us = 50
        Invalid_Device_Type = 51
        Invalid_Side = 52
        Invalid_Call_State = 53
        Too_Many_Passengers = 54
        No_Elevators_Available = 55
        Access_Denied = 56
    End Enum

    ''' <summary>
    ''' Connected takes 0 by position, so an unset State reads as Connected.
    ''' </summary>
    Friend Enum State
        Connected
        Disconnected
    End Enum

    ''' <summary>
    ''' New is 0, so a transaction status that was never set reads as new.
    ''' </summary>
    Friend Enum TransactionStatus
        [New] = 0
        Completed = 1
        RecordOnly = 2
        Disabled = 3
    End Enum

End Namespace
