' Runs the panel polling service. StartComms builds the shared Comms object, retrying each minute,
' then loops until StopComms sets StopLooping. For outbound network types it queries panel
' addresses and starts one Process thread for each address not yet in ConnectedIPs, and the serial
' path gets one extra thread that runs Process with no address. The Reverse type instead accepts
' panels that dial in on a listener and polls each connection inline. Each pass loads panels
' through LoadACUList, then runs package processing and transaction collection site by site,
' passing socket and cipher state through SharedValues.
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Threading
Imports JallaTra.Enums

''' <summary>
''' Holds one outbound TCP connection for a Comms parent: the socket, host and port from settings, a
''' heartbeat flag whose setter sends mask frames, a receiving flag, and any partly received frame.
''' </summary>
Friend Class KONEConnection
    ''' <summary>
    ''' Set once in the constructor; its ID keys both the settings lookup and the site lookup in the
    ''' heartbeat setter.
    ''' </summary>
    Private _parent As Comms
    Private _sock As Socket
    Private _hasHeartBeat As Boolean
    Private _isReceiving As Boolean
    Private _host As String
    Private _port As String
    Public ReadOnly Property Parent As Comms
        Get
            Return Me._parent
        End Get
    End Property

    ''' <summary>
    ''' The setter only swaps the reference; the previous socket is not closed here, so whoever
    ''' replaces it owns closing it.
    ''' </summary>
    Public Property Sock As Socket
        Get
            Return Me._sock
        End Get
        Set
            Me._sock = Value
            ' Bytes kept from the old socket begin no frame on the new one.
            Me.PartialFrame = {}
        End Set
    End Property
    ''' <summary>
    ''' The start of a frame that TCP has not fully delivered yet; KONE.Receive reads on from it.
    ''' </summary>
    Public Property PartialFrame As Byte() = {}
    ''' <summary>
    ''' Setting True runs a blocking handshake before the flag changes: with a site found, four
    ''' site-wide masks (DOP connected, DOP disconnected, COP connected, COP disconnected) then a
    ''' connected and disconnected pair per panel, one second apart. For 3 panels that is 3 + 2×3 =
    ''' 9 seconds of sleeps. Setting True again repeats it; setting False just stores the flag.
    ''' </summary>
    Public Property HasHeartBeat As Boolean
        Get
            Return Me._hasHeartBeat
        End Get
        Set(value As Boolean)
            'If we have just established a heartbeat then we send the connection masks
            If value Then
                Dim SiteId As Guid = KONE.GetSite_ID(Me.Parent.ID)

                ' With no site found for the parent, no masks are sent, but the flag is still
                ' stored below.
                If Not Equals(SiteId, Guid.Empty) Then
                    'Send DoP Mask to indicate our connection
                    Dim Mask = KONE.Global_Mask(SiteId, MaskType.DOP, State.Connected)
                    Me.Sock.Send(Mask)

                    ' Each one-second pause separates consecutive mask frames on the stream; the
                    ' same spacing is kept before every later send.
                    Thread.Sleep(1000)

                    'Send DoP Mask to indicate our disconnection
                    Dim Mask1 = KONE.Global_Mask(SiteId, MaskType.DOP, State.Disconnected)
                    Me.Sock.Send(Mask1)

                    Thread.Sleep(1000)

                    'Send CoP Mask to indicate our connection
                    Dim Mask2 = KONE.Global_Mask(SiteId, MaskType.COP, State.Connected)
                    Me.Sock.Send(Mask2)

                    Thread.Sleep(1000)

                    'Send CoP Mask to indicate our disconnection
                    Dim Mask3 = KONE.Global_Mask(SiteId, MaskType.COP, State.Disconnected)
                    Me.Sock.Send(Mask3)

                    ' Panel-specific masks come only after all four site-wide masks.
                    Dim lstPanels As List(Of Panel) = KONE.GetAllKONEPanels(Me.Parent)

                    For Each panel In lstPanels
                        Thread.Sleep(1000)
                        Dim Mask4 = KONE.Specific_Mask(panel, State.Connected)
                        Me.Sock.Send(Mask4)

                        Thread.Sleep(1000)

                        Dim Mask5 = KONE.Specific_Mask(panel, State.Disconnected)
                        Me.Sock.Send(Mask5)
                    Next

                End If

            End If

            ' Stored only after every send succeeded; if a Send throws, the exception leaves the
            ' setter and the flag keeps its old value. Readers during the handshake also still see
            ' the old value.
            Me._hasHeartBeat = value

        End Set
    End Property
    Public Property IsReceiving As Boolean
        Get
            Return Me._isReceiving
        End Get
        Set(value As Boolean)
            Me._isReceiving = value
        End Set
    End Property
    Public ReadOnly Property Host As String
        Get
            Return Me._host
        End Get
    End Property
    Public ReadOnly Property Port As String
        Get
            Return Me._port
        End Get
    End Property
    ''' <summary>
    ''' The socket is created unconnected with a 1-second receive timeout and a 5-second send
    ''' timeout. _host and _port are handed to the settings lookup along with IsPrimary, the only
    ''' place this class fills them.
    ''' </summary>
    Public Sub New(ByRef parent As Comms, IsPrimary As Boolean)
        Me._parent = parent
        Me._sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Me._sock.ReceiveTimeout = 1000
        Me._sock.SendTimeout = 5000
        CommsSettings.GetKONEConnectionSettings(parent.ID, IsPrimary, Me._host, Me._port)
    End Sub
End Class

Public Class MainLoop

    ''' <summary>
    ''' The Comms object representing the settings and current state of the Client Software
    ''' </summary>
    Private Shared CommsObj As Comms = Nothing

    ''' <summary>
    ''' Set once the serial thread starts and never cleared here, so at most one serial polling
    ''' thread is started per run; while it is False the serial count query is repeated on every
    ''' pass.
    ''' </summary>
    Private Shared AlreadyDoingSerial As Boolean = False

    ''' <summary>
    ''' Logs the stop by Comms type, writes system log entry 16, marks the software disconnected and
    ''' stops timers; any failure there is swallowed. StopLooping is set in a second Try so the
    ''' loops still end if the first block threw part way.
    ''' </summary>
    Public Shared Sub StopComms()
        Try

            ' With CommsObj Nothing, the ?. comparison yields Nothing rather than throwing, which
            ' If treats as not True, so the last log line is used.
            If CommsObj?.Type = CommsType.Reverse Then
                ErrorManagement.LogInfo("Valvivio Aurora Reverse Communications Stopped")
            ElseIf CommsObj?.Type = CommsType.VirtualElevator Then
                ErrorManagement.LogInfo("Valvivio Aurora Virtual Elevator Communications Stopped")
            Else
                ErrorManagement.LogInfo("Valvivio BrivoNo Stopped")
            End If


            Commands.WriteSystemLog(Nothing, 16, Nothing)
            SoftwareConnections.UpdateConnectionStatus(False, False)
            CommsObj.StopTimers()

        Catch
            'Do nothing, server down maybe but trying to stop

        End Try
        Try
            ' StartComms checks this flag at the top of each pass and every Process thread at the
            ' top of each poll, so work in progress finishes before they exit.
            CommsObj.StopLooping = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Blocks the calling thread for the life of the service: first until a Comms object can be
    ''' built, then in the poll loop until StopComms. SendRecWaitTimer is later halved by Process as
    ''' its pause between passes.
    ''' </summary>
    Public Shared Sub StartComms(ByVal SendRecWaitTimer As Integer, ByVal commsType As CommsType)
        SharedValues.SendRecWaitTimer = SendRecWaitTimer

        If commsType = CommsType.Reverse Then
            ErrorManagement.LogInfo("Valvivio Aurora Reverse Communications Started")
            ' Set to use encryption
            SharedValues.Encryption = True
        ElseIf commsType = CommsType.VirtualElevator Then
            ErrorManagement.LogInfo("Valvivio Aurora Virtual Elevator Communications Started")
        Else
            ErrorManagement.LogInfo("Valvivio BrivoNo Started")
        End If
        ' Building Comms can fail, for example with a SqlException when the database is
        ' unreachable; the loop retries once a minute until it succeeds, logging the full error
        ' only in debug mode.
        While CommsObj Is Nothing
            Try
                CommsObj = New Comms(commsType)
            Catch ex As Exception
                If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                CommsObj = Nothing
                If TypeOf (ex) Is SqlException Then
                    ErrorManagement.LogError("Cannot connect to database")
                End If
                Thread.Sleep(60000)
            End Try
        End While
        ' Each pass picks the address query for the Comms type, starts a thread for any new
        ' address, then sleeps 5 seconds; an error anywhere in the pass makes it sleep 60 seconds
        ' instead.
        While Not CommsObj.StopLooping
            Try

                Dim CommandText As String = String.Empty
                Select Case CommsObj.Type
                    Case CommsType.Reverse
                        ' Panels dial in on ListenPort; there are no addresses to poll.
                        ReverseComms()
                        CommsObj.DeleteFailedServerPackages()
                        ' Skips the address query and the 5-second sleep; ReverseComms paces this
                        ' loop itself by waiting up to 5 seconds for a caller.
                        Continue While
                    Case CommsType.VirtualElevator

                        ' The default filter covers both types 13 and 14; the integration flags
                        ' narrow it to one type when only one flag is on, and with neither flag on
                        ' both types stay included.
                        Dim Where = "(Panel.Type = 13 OR Panel.Type = 14)"
                        If SharedValues.isKONEIntegration AndAlso SharedValues.isTKEIntegration Then
                            Where = "(Panel.Type = 13 OR Panel.Type = 14)"
                        ElseIf SharedValues.isKONEIntegration Then
                            Where = "Panel.Type = 13"
                        ElseIf SharedValues.isTKEIntegration Then
                            Where = "Panel.Type = 14"
                        End If

                        CommandText = String.Format("SELECT DISTINCT(Panel.CommsIPAddress) FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Deleted = 0 AND DeviceStatus.Status <> 1 AND Panel.CommsType = 1 AND {0} AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 ",
                                                                            Where)

                    Case Else
                        ' The serial panels are polled by one dedicated thread, started only when
                        ' at least one matching serial panel exists for this server. A count of 0
                        ' leaves AlreadyDoingSerial False, so the count is queried again next
                        ' pass.
                        If Not AlreadyDoingSerial Then

                            Dim SerialCountSQL As String = "SELECT Count(*) AS HowMany FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Deleted = 0 AND Panel.CommsType = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) AND DeviceStatus.Status <> 1 AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 "

                            Using DbConnection = JallaTra.DAL.Common.GetNewConnection()
                                Using SerialCountCommand = JallaTra.DAL.Common.GetNewCommand(SerialCountSQL, DbConnection)
                                    SerialCountCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, CommsObj.ID))

                                    DbConnection.Open()
                                    Using Reader = SerialCountCommand.ExecuteReader()
                                        If Reader.HasRows Then
                                            Reader.Read()
                                            If Reader("HowMany") > 0 Then
                                                ' Start serial processing
                                                Dim SerialHandlerThread As New Thread(Sub() Serial())
                                                SerialHandlerThread.Start()
                                                AlreadyDoingSerial = True
                                            End If
                                        End If
                                    End Using
                                End Using
                            End Using
                        End If
                        ' Network panels of the listed types assigned to this server; DISTINCT
                        ' gives one row per address even when several panels share it.
                        CommandText = "SELECT DISTINCT(Panel.CommsIPAddress) FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Deleted = 0 AND DeviceStatus.Status <> 1 AND Panel.CommsType = 1 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12 OR Panel.Type = 18) AND Site.PollingSuspended = 0 AND Panel.CommsLocation = @ID "
                End Select
                Using DbConnection = JallaTra.DAL.Common.GetNewConnection()
                    Using DbCommand = JallaTra.DAL.Common.GetNewCommand(CommandText, DbConnection)
                        DbCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, CommsObj.ID))

                        DbConnection.Open()

                        Using Reader = DbCommand.ExecuteReader()
                            If Reader.HasRows Then
                                While Reader.Read()
                                    Dim Sip As String = CStr(Reader("CommsIPAddress"))
                                    ' Together with the removal at the end of Process, this lock
                                    ' makes check, add and start one step. One address never gets
                                    ' two Process threads, and an address whose thread has ended
                                    ' is started again on a later pass.
                                    SyncLock CommsObj.ConnectedIPs
                                    If CommsObj.ConnectedIPs.FirstOrDefault(Function(x) x.IP = Sip) Is Nothing Then
                                        Dim ConInfo As New IPInfo
                                        ConInfo.IP = Sip
                                        CommsObj.ConnectedIPs.Add(ConInfo)
                                        Dim t As New Thread(Sub() Process(Sip))
                                        t.Start()
                                    End If
                                    End SyncLock
                                End While
                            End If
                        End Using


                        DbConnection.Close()
                    End Using
                End Using
                ' Runs after each outbound pass whether or not any new addresses were found.
                CommsObj.DeleteFailedServerPackages()

                Thread.Sleep(5000)
            Catch ex As Exception
                If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                If TypeOf (ex) Is SqlException Then
                    ErrorManagement.LogError("Cannot connect to database")
                End If
                Thread.Sleep(60000)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Polls every panel behind one address, or the serial panels when IP is Nothing, until
    ''' StopLooping. The address's ConnectedIPs entry is removed on exit so StartComms can start it
    ''' again.
    ''' </summary>
    Private Shared Sub Process(ByVal IP As String)
        ' Stored in SharedValues, where package processing reads it; created unconnected here with
        ' a 500 ms receive timeout and 5-second send timeout.
        SharedValues.Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        SharedValues.Socket.ReceiveTimeout = 500
        SharedValues.Socket.SendTimeout = 5000

        ' Reused across passes and cleared at the start of each one, so a panel deleted or
        ' filtered out in the database drops out on the next pass.
        Dim lstPanels As New List(Of Panel)

        SharedValues.TryInactivePanelsCOM = DateTime.UtcNow

        While Not CommsObj.StopLooping
            Try
                ' Inactive panels are tried at most once per 4 minutes. TryInactivePanelsCOM
                ' starts at now, so the first pass sets the next try 4 minutes ahead with
                ' NICCheckInactive True, and passes before that time run with it False.
                If SharedValues.TryInactivePanelsCOM > DateTime.UtcNow Then
                    SharedValues.NICCheckInactive = False
                Else
                    SharedValues.TryInactivePanelsCOM = DateTime.UtcNow.AddMinutes(4)
                    SharedValues.NICCheckInactive = True
                End If
                ' The serial thread (no IP) checks its inactive panels on the same 4-minute turn.
                If IP Is Nothing Then SharedValues.SerialCheckInactive = SharedValues.NICCheckInactive

                lstPanels.Clear()
                LoadACUList(CommsObj, lstPanels, IP)

                ' GroupBy then First yields each Site_ID once, in first-seen order; panels at
                ' sites A, B, A give A then B. Each site gets its own ProcessPackage call over the
                ' full list, followed by GetTrans on that same list.
                Dim distinctSiteIDs = lstPanels.ToList.GroupBy(Function(x) x.Site_ID).Select(Function(grps) grps.First.Site_ID)
                For Each siteID As Guid In distinctSiteIDs
                    PackageProcessing.ProcessPackage(CommsObj, lstPanels, IP, siteID, Nothing)
                    Tranactions.GetTrans(lstPanels)
                Next
            Catch ex As Exception
                If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                If TypeOf (ex) Is SqlException Then
                    ErrorManagement.LogError("Cannot connect to database")
                End If
                Thread.Sleep(60000)
            Finally
                ' Runs after every pass, including after the 60-second error wait; a
                ' SendRecWaitTimer of 3000 gives a 1500 ms pause.
                Thread.Sleep(SharedValues.SendRecWaitTimer / 2)
            End Try

        End While

        ' Close waits up to 5 seconds for queued data to be sent before releasing the socket.
        SharedValues.Socket.Close(5000)
        SharedValues.Socket = Nothing

        ' If the first removal throws, it waits a random 500 to 601 ms (101 times Rnd in [0, 1)
        ' plus 500, rounded by CInt), then removes only the first entry with this address by
        ' index.
        Try
            SyncLock CommsObj.ConnectedIPs
                CommsObj.ConnectedIPs.RemoveAll(Function(x) x.IP = IP)
            End SyncLock
        Catch ex As Exception
            Thread.Sleep(CInt(101 * Rnd() + 500))
            SyncLock CommsObj.ConnectedIPs
                Dim i As Integer = CommsObj.ConnectedIPs.FindIndex(Function(x) x.IP = IP)
                If i >= 0 Then
                    CommsObj.ConnectedIPs.RemoveAt(i)
                End If
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Polls the serial panels (CommsType 0) the way Process polls one address: without an IP,
    ''' LoadACUList and ProcessPackage take the serial panels.
    ''' </summary>
    Private Shared Sub Serial()
        Process(Nothing)
    End Sub

    ''' <summary>
    ''' Created on the first ReverseComms call and kept for the rest of the run, so ListenPort is
    ''' read once.
    ''' </summary>
    Private Shared ReverseListener As TcpListener

    ''' <summary>
    ''' Runs on the StartComms thread, which StartComms set to encrypt. Takes a panel waiting on
    ''' ListenPort (waiting up to 5 seconds), then runs one pass of packages and transactions for
    ''' each connection, with that connection's socket and cipher state from its IPInfo.
    ''' </summary>
    Private Shared Sub ReverseComms()
        ' Listens on every local IPv4 address on the configured ListenPort.
        If ReverseListener Is Nothing Then
            ReverseListener = New TcpListener(IPAddress.Any, CommsObj.ListenPort)
            ReverseListener.Start()
        End If
        SharedValues.usingnic = True
        ' Poll's timeout is in microseconds, so 5000000 waits up to 5 seconds. At most one waiting
        ' panel is accepted per pass, so panels dialling in together are taken one per pass.
        If ReverseListener.Server.Poll(5000000, SelectMode.SelectRead) Then AcceptReverse(ReverseListener.AcceptSocket())

        ' ToList copies the list so a dropped connection can be removed from ConnectedIPs inside
        ' the loop without breaking the enumeration.
        For Each ipItem As IPInfo In CommsObj.ConnectedIPs.ToList()
            ' Package processing reads the socket and cipher state from SharedValues, so each
            ' connection's values are loaded there before its pass.
            SharedValues.Socket = ipItem.Socket
            SharedValues.encHandle = ipItem.IPencHandle
            SharedValues.ThreadEncryptVector = ipItem.EncryptVector
            SharedValues.ThreadDecryptVector = ipItem.DecryptVector

            ' With the Reverse type, LoadACUList selects CommsType 2 panels at this address.
            Dim lstPanels As New List(Of Panel)
            LoadACUList(CommsObj, lstPanels, ipItem.IP)
            PackageProcessing.ProcessPackage(CommsObj, lstPanels, ipItem.IP, ipItem.Site_ID, ipItem)
            Tranactions.GetTrans(lstPanels)

            ' The vectors are the thread's for this pass only, so the decrypt vector is stored back.
            ipItem.DecryptVector = SharedValues.ThreadDecryptVector
            ' Connected reflects the last send or receive, so a panel that hung up is dropped
            ' after the pass in which an operation on its socket failed.
            If Not ipItem.Socket.Connected Then
                ipItem.Socket.Close()
                CommsObj.ConnectedIPs.Remove(ipItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A panel that dialled in is known by its address: the master panel (CommsType 2, no
    ''' CommsMasterPanel_ID) at that address on this server. As on an outbound connection, the
    ''' vector goes first, in clear. An address with no master panel is hung up on.
    ''' </summary>
    Private Shared Sub AcceptReverse(ByVal socket As Socket)
        ' The panel is matched by the address it connects from, taken with its port from the
        ' remote end point.
        Dim ipItem As New IPInfo With {.Socket = socket, .IP = CType(socket.RemoteEndPoint, IPEndPoint).Address.ToString(), .Port = CType(socket.RemoteEndPoint, IPEndPoint).Port}
        ' Both directions get 5-second timeouts on an accepted socket.
        socket.ReceiveTimeout = 5000
        socket.SendTimeout = 5000

        Using DbConnection = JallaTra.DAL.Common.GetNewConnection()
            ' Only the first matching row is read; any further master panels at the same address
            ' are ignored.
            Using DbCommand = JallaTra.DAL.Common.GetNewCommand("SELECT ID, SerialNumber, Site_ID FROM Panel WITH (NOLOCK) WHERE Deleted = 0 AND CommsType = 2 AND CommsMasterPanel_ID IS NULL AND CommsLocation = @ID AND CommsIPAddress = @IP ", DbConnection)
                DbCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                DbCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@IP", DAL.DbDataType.NVarChar, 50, ipItem.IP))
                DbConnection.Open()
                Using Reader = DbCommand.ExecuteReader()
                    If Reader.Read() Then
                        ipItem.Master_ID = Reader("ID")
                        ipItem.MasterSerial = Reader("SerialNumber")
                        ipItem.Site_ID = Reader("Site_ID")
                    End If
                End Using
            End Using
        End Using
        If ipItem.Master_ID = Guid.Empty Then
            ErrorManagement.LogWarning(String.Format("No reverse panel at {0}", ipItem.IP))
            socket.Close()
            Return
        End If

        SharedValues.Socket = socket
        ' InitEncryption runs with SharedValues.Socket already set to this socket. The new vector
        ' is sent before anything else on the connection, then the handle and both vectors are
        ' kept in the IPInfo so ReverseComms can restore them for each pass.
        Encryption.InitEncryption(SharedValues.ThreadEncryptVector, CommsObj.ID)
        socket.Send(SharedValues.ThreadEncryptVector)
        ipItem.IPencHandle = SharedValues.encHandle
        ipItem.EncryptVector = SharedValues.ThreadEncryptVector
        ipItem.DecryptVector = SharedValues.ThreadDecryptVector

        ' A panel that dials in again replaces its old connection.
        CommsObj.ConnectedIPs.RemoveAll(Function(x) x.IP = ipItem.IP)
        CommsObj.ConnectedIPs.Add(ipItem)
        ErrorManagement.LogInfo(String.Format("Reverse panel {0} connected from {1}", ipItem.MasterSerial, ipItem.IP))
    End Sub

    ''' <summary>
    ''' Appends to Panels (clearing is the caller's job). The VirtualElevator query joins ECU for
    ''' extra columns. Otherwise an address selects network or reverse panels, and no address
    ''' selects serial panels. On passes that check inactive panels, the status filter widens from
    ''' statuses 0 and 3 to every status except 1.
    ''' </summary>
    Private Shared Sub LoadACUList(ByRef CommsObj As Comms, ByRef Panels As List(Of Panel), Optional IP As String = Nothing)
        Dim CommandText As String = String.Empty
        Select Case CommsObj.Type
            Case CommsType.VirtualElevator
                CommandText = String.Format("SELECT Panel.ID, Panel.Type, ECU.SubType, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, DeviceStatus.CommsErrorCount, Panel.Name, Panel.RegionalTimeZone, Panel.ExtendedMemory, Panel.FirmwareVersion, ECU.Kiosk, ECU.Floor_Number, ECU.Sides, ECU.GroupNumber, Site.ID AS Site_ID, Site.CustomID, Site.Name AS Site_Name, Panel.Number FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID INNER JOIN ECU ON ECU.Panel_ID = Panel.ID WHERE Panel.Deleted = 0 AND Panel.CommsType = 1 AND Site.PollingSuspended = 0 AND Site.Deleted = 0 AND (Panel.Type = 13 OR Panel.Type = 14) AND {0} AND CommsIPAddress = @IP AND Panel.CommsLocation = @ID ",
                                                            If(SharedValues.NICCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))
            Case Else
                If IP IsNot Nothing Then
                    ' {1} is 2 for Reverse and 1 otherwise, so one query serves both outbound and
                    ' dialled-in panels.
                    CommandText = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, DeviceStatus.CommsErrorCount, Panel.Name, Panel.RegionalTimeZone, Panel.ExtendedMemory, Panel.FirmwareVersion, Site.ID AS Site_ID, Site.CustomID, Site.Name AS Site_Name, Panel.Number FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Deleted = 0 AND Panel.CommsType = {1} AND Site.PollingSuspended = 0 AND Site.Deleted = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12 OR Panel.Type = 18) AND Panel.CommsLocation = @ID AND CommsIPAddress = @IP AND {0} ",
                                                                If(SharedValues.NICCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"),
                                                                If(CommsObj.Type = CommsType.Reverse, 2, 1))
                Else
                    ' The serial query takes its inactive check from SerialCheckInactive, which
                    ' only the serial Process thread sets, and has no address filter.
                    CommandText = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, DeviceStatus.CommsErrorCount, Panel.Name, Panel.RegionalTimeZone, Panel.ExtendedMemory, Panel.FirmwareVersion, Site.ID AS Site_ID, Site.CustomID, Site.Name AS Site_Name, Panel.Number FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Deleted = 0 AND Panel.CommsType = 0 AND Site.PollingSuspended = 0 AND Site.Deleted = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) AND {0} AND Panel.CommsLocation = @ID ",
                                                        If(SharedValues.SerialCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))
                End If
        End Select

        Using DbConnection = JallaTra.DAL.Common.GetNewConnection()
            Using DbCommand = JallaTra.DAL.Common.GetNewCommand(CommandText, DbConnection)
                DbCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                Dim IPParameter = DbCommand.CreateParameter()
                IPParameter.ParameterName = "@IP"
                ' @IP is added on every branch, even for the serial query, which does not
                ' reference it.
                IPParameter.Value = If(IP, String.Empty)
                DbCommand.Parameters.Add(IPParameter)
                DbConnection.Open()

                Using DbReader = DbCommand.ExecuteReader
                    If DbReader.HasRows Then

                        While DbReader.Read
                            Dim currentPanel As New Panel(CommsObj)


                            ' 29 bytes in 17-byte mode and 33 otherwise, fixed per panel from the
                            ' Comms setting at load time.
                            currentPanel.TransactionLength = If(CommsObj.In17ByteMode, 29, 33)

                            currentPanel.ID = DbReader("ID")
                            currentPanel.Name = DbReader("Name")
                            currentPanel.Site_ID = DbReader("Site_ID")
                            currentPanel.SiteName = DbReader("Site_Name")

                            If Not IsDBNull(DbReader("CustomID")) Then
                                currentPanel.SiteCustomID = DbReader("CustomID")
                            End If

                            currentPanel.TimeZone = DbReader("RegionalTimeZone")
                            currentPanel.Type = CType(DbReader("Type"), PanelType)
                            ' Any SDAC panel turns encryption on for the whole process; nothing in
                            ' this method turns it off again.
                            If currentPanel.Type = PanelType.SDAC Then
                                SharedValues.Encryption = True
                            End If

                            ' Only the VirtualElevator query returns SubType (from ECU), so the
                            ' column is found by name before it is read; the other queries leave
                            ' SubType unset.
                            If Enumerable.Range(0, DbReader.FieldCount).Any(Function(i) String.Equals(DbReader.GetName(i), "SubType", StringComparison.OrdinalIgnoreCase)) Then
                                currentPanel.SubType = DbReader("SubType")
                            End If

                            currentPanel.Serial = DbReader("SerialNumber")
                            currentPanel.Status = DbReader("Status")
                            currentPanel.Password = DbReader("Password")
                            currentPanel.ExtendedMemory = DbReader("ExtendedMemory")
                            currentPanel.Number = DbReader("Number")

                            ' With no old password stored, the current password also serves as the
                            ' old one.
                            If Not IsDBNull(DbReader("OldPassword")) Then
                                currentPanel.OldPass = DbReader("OldPassword")
                            Else
                                currentPanel.OldPass = DbReader("Password")
                            End If

                            ' A null or non-numeric firmware version becomes 0.
                            If Not IsDBNull(DbReader("FirmwareVersion")) AndAlso IsNumeric(DbReader("FirmwareVersion")) Then
                                currentPanel.FirmwareVersion = DbReader("FirmwareVersion")
                            Else
                                currentPanel.FirmwareVersion = 0
                            End If

                            If Not IsDBNull(DbReader("CommsErrorCount")) Then
                                currentPanel.ErrorCount = DbReader("CommsErrorCount")
                            Else
                                currentPanel.ErrorCount = 0
                            End If

                            ' Only stored values 0 and 1 are mapped; any other value leaves
                            ' PortSpeed at its Panel default.
                            If Not IsDBNull(DbReader("CommsBaudRate")) Then
                                Select Case DbReader("CommsBaudRate")
                                    Case 0
                                        currentPanel.PortSpeed = 0
                                    Case 1
                                        currentPanel.PortSpeed = 1
                                End Select
                            Else
                                currentPanel.PortSpeed = 0
                            End If

                            ' CommsType 0 is serial (COM) and 1 network (NIC); a reverse panel (2)
                            ' talks on the connection it made.
                            currentPanel.ConnectionType = DbReader("CommsType")
                            currentPanel.Port = DbReader("CommsPort")

                            If Not IsDBNull(DbReader("CommsIPAddress")) Then
                                currentPanel.IP = CStr(DbReader("CommsIPAddress"))
                            Else
                                currentPanel.IP = String.Empty
                            End If

                            ' The floor, kiosk, sides and group columns come only from the
                            ' VirtualElevator query; a null Sides or GroupNumber defaults to 1.
                            If currentPanel.Type = PanelType.CA150EVTX Then
                                currentPanel.Floor_Number = DbReader("Floor_Number")
                                currentPanel.Kiosk = DbReader("Kiosk")
                                currentPanel.Sides = CType(If(IsDBNull(DbReader("Sides")), 1, DbReader("Sides")), TKESides)
                                currentPanel.GroupNumber = If(IsDBNull(DbReader("GroupNumber")), 1, DbReader("GroupNumber"))

                            ElseIf currentPanel.Type = PanelType.CA150EVKX Then
                                ' SubType 1 reads both kiosk and floor, 2 reads only kiosk, and
                                ' other subtypes read neither.
                                Select Case currentPanel.SubType
                                    Case 1 ' Vertical
                                        currentPanel.Kiosk = DbReader("Kiosk")
                                        currentPanel.Floor_Number = DbReader("Floor_Number")

                                    Case 2 ' Horizontal
                                        currentPanel.Kiosk = DbReader("Kiosk")
                                End Select
                            End If

                            Panels.Add(currentPanel)
                        End While
                    End If
                End Using
                DbConnection.Close()
            End Using
        End Using
    End Sub

End Class
