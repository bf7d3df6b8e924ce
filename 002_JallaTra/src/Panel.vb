''' <summary>
''' One access panel as the comms service loaded it (MainLoop.LoadACUList, KONE.GetAllKONEPanels),
''' with the flags the last status poll left on it.
''' </summary>
Friend Class Panel
    Private ReadOnly _parent As Comms

    Public Sub New(ByRef parent As Comms)
        Me._parent = parent
    End Sub

    ''' <summary>
    ''' The Comms object that loaded this panel.
    ''' </summary>
    Public ReadOnly Property Parent As Comms
        Get
            Return Me._parent
        End Get
    End Property

    Public Property ID As Guid
    Public Property Name As String
    Public Property Number As Integer
    Public Property Site_ID As Guid
    Public Property SiteName As String
    Public Property SiteCustomID As String
    ''' <summary>
    ''' Windows time zone id, as TimeZoneInfo.FindSystemTimeZoneById takes it.
    ''' </summary>
    Public Property TimeZone As String
    Public Property Type As Enums.PanelType
    ''' <summary>
    ''' ECU sub type of an elevator panel: 1 is a DOP (vertical), 2 a COP (horizontal).
    ''' </summary>
    Public Property SubType As Integer
    ''' <summary>
    ''' Serial number as it is sent in every package.
    ''' </summary>
    Public Property Serial As String
    ''' <summary>
    ''' DeviceStatus.Status of the panel.
    ''' </summary>
    Public Property Status As Integer
    Public Property Password As String
    ''' <summary>
    ''' The password before the last change; the current one when there was none.
    ''' </summary>
    Public Property OldPass As String
    Public Property ExtendedMemory As Boolean
    Public Property FirmwareVersion As Decimal
    ''' <summary>
    ''' DeviceStatus.CommsErrorCount, the polls missed in a row.
    ''' </summary>
    Public Property ErrorCount As Integer
    ''' <summary>
    ''' 0 opens the serial port at 57600 and 1 at 115200 (Commands.OpenComPort).
    ''' </summary>
    Public Property PortSpeed As Integer
    Public Property ConnectionType As Enums.ConnectionType
    Public Property Port As Integer
    Public Property IP As String
    Public Property Kiosk As Integer
    Public Property Floor_Number As Integer
    Public Property Sides As Enums.TKESides
    Public Property GroupNumber As Integer
    ''' <summary>
    ''' Length of one transaction record: 29 in 17-byte mode, 33, or 34 when the panel says so.
    ''' </summary>
    Public Property TransactionLength As Integer
    Public Property GotStatusResponse As Boolean
    Public Property HasAlarms As Boolean
    Public Property HasTransactions As Boolean

    ''' <summary>
    ''' Unlocks the panel with its password, then with the password it had before the last change.
    ''' </summary>
    Public Function Unlock() As Boolean
        Return Commands.UnlockUnit(Me, Me.Password) OrElse Commands.UnlockUnit(Me, Me.OldPass)
    End Function

End Class
