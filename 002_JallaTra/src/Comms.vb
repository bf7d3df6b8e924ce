' Runs one communication server instance. The constructor finds or creates this server's database
' record, loads its settings and, depending on the server type, opens KONE or TKE elevator links
' before it starts the periodic timers. Timer handlers run on thread-pool threads. The database
' handlers and the TKE send handlers each turn their timer off during a tick and turn it back on
' through RestartUnlessStopped, which checks a flag that StopTimers sets under the same lock. KONE
' traffic goes through one byte-array queue that is sent one message per 100 ms tick to both
' links. TKE packets arrive through UDP callbacks that queue replies into a separate queue, and a
' one-shot timer drains that queue.
Imports JallaTra.Enums
Imports System.Threading
Friend Class Comms
    Private _id As Guid
    Private _type As CommsType = CommsType.Regular
    Private _in17ByteMode As Boolean = False
    Private _autoDisablePanels As Boolean = False
    Private _isDGA As Boolean = False
    Private _autoDeleteOnExpiryType As Integer = 0
    Property DatabaseFull As Boolean = False

    Private _connectedIPs As List(Of IPInfo)
    ''' <summary>
    ''' Created on first read, so callers always get a list and never Nothing.
    ''' </summary>
    Public ReadOnly Property ConnectedIPs As List(Of IPInfo)
        Get
            If _connectedIPs Is Nothing Then
                _connectedIPs = New List(Of IPInfo)
            End If
            Return _connectedIPs
        End Get
    End Property

    Public Property StopLooping As Boolean = False

    Public ReadOnly Property Type As CommsType
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property In17ByteMode As Boolean
        Get
            Return _in17ByteMode
        End Get
    End Property

    Public ReadOnly Property AutoDisablePanels As Boolean
        Get
            Return _autoDisablePanels
        End Get
    End Property

    Public ReadOnly Property AutoDeleteOnExpiryType As Integer
        Get
            Return _autoDeleteOnExpiryType
        End Get
    End Property

    Private _connectionStatusTimer As Timers.Timer
    ''' <summary>
    ''' _timersLock guards _timersStopped so that a handler ending its tick and StopTimers cannot
    ''' interleave. Either the handler re-enables its timer before the flag is set and StopTimers
    ''' then stops it, or the handler sees the flag and leaves the timer off.
    ''' </summary>
    Private ReadOnly _timersLock As New Object
    Private _timersStopped As Boolean = False
    Private ReadOnly Property ConnectionStatusTimer As Timers.Timer
        Get
            If _connectionStatusTimer Is Nothing Then
                ' Fires every 10 seconds to refresh this server's connection status. The handler
                ' turns the timer off while it works, so slow database calls never overlap.
                _connectionStatusTimer = New System.Timers.Timer(TimeSpan.FromSeconds(10).TotalMilliseconds)
                AddHandler _connectionStatusTimer.Elapsed, AddressOf UpdateLastSeen
            End If
            Return _connectionStatusTimer
        End Get
    End Property

    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' Starts at today's date, so the daily sync in MidNightSync cannot run on the day the server
    ''' starts. The first run can only happen the next day.
    ''' </summary>
    Private _nextClockSync As Date = Date.Today
    Private ReadOnly Property NextClockSync As Date
        Get
            Return _nextClockSync
        End Get
    End Property

    Private _clockSyncTimer As Timers.Timer
    Private ReadOnly Property ClockSyncTimer As Timers.Timer
        Get
            If _clockSyncTimer Is Nothing Then
                ' Checks once a minute. MidNightSync decides whether this minute is the one to
                ' sync in.
                _clockSyncTimer = New System.Timers.Timer(TimeSpan.FromMinutes(1).TotalMilliseconds)
                AddHandler _clockSyncTimer.Elapsed, AddressOf MidNightSync
            End If
            Return _clockSyncTimer
        End Get
    End Property

    Private _autoDisablePanelsTimer As Timers.Timer
    Private ReadOnly Property AutoDisablePanelsTimer As Timers.Timer
        Get
            If _autoDisablePanelsTimer Is Nothing Then
                ' Hourly; it is started only when AutoDisablePanels is True at the end of the
                ' constructor.
                _autoDisablePanelsTimer = New System.Timers.Timer(TimeSpan.FromHours(1).TotalMilliseconds)
                AddHandler _autoDisablePanelsTimer.Elapsed, AddressOf ExecuteAutoDisablePanels
            End If
            Return _autoDisablePanelsTimer
        End Get
    End Property


#Region "KONE Settings"
    Private _KONEPrimaryConnection As KONEConnection
    Public ReadOnly Property KONEPrimaryConnection As KONEConnection
        Get
            Return _KONEPrimaryConnection
        End Get
    End Property

    Private _KONEBackupConnection As KONEConnection
    Public ReadOnly Property KONEBackupConnection As KONEConnection
        Get
            Return _KONEBackupConnection
        End Get
    End Property

    Private _KONEHeartBeatTimer As Timers.Timer
    Private ReadOnly Property KONEHeartBeatTimer As Timers.Timer
        Get
            If _KONEHeartBeatTimer Is Nothing Then
                ' Every 7 seconds a heartbeat is queued rather than sent directly, so it goes out
                ' in order behind any messages already waiting in KONEMsgs.
                _KONEHeartBeatTimer = New System.Timers.Timer(TimeSpan.FromSeconds(7).TotalMilliseconds)
                AddHandler _KONEHeartBeatTimer.Elapsed, AddressOf SendHeartBeat
            End If
            Return _KONEHeartBeatTimer
        End Get
    End Property

    Private _KONEReceiveTimer As Timers.Timer
    Private ReadOnly Property KONEReceiveTimer As Timers.Timer
        Get
            If _KONEReceiveTimer Is Nothing Then
                ' Polls both KONE links for incoming data every 3 seconds through KONEReceive.
                _KONEReceiveTimer = New System.Timers.Timer(TimeSpan.FromSeconds(3).TotalMilliseconds)
                AddHandler _KONEReceiveTimer.Elapsed, AddressOf KONEReceive
            End If
            Return _KONEReceiveTimer
        End Get
    End Property

    Private _KONEMessageTimer As Timers.Timer
    Private ReadOnly Property KONEMessageTimer As Timers.Timer
        Get
            If _KONEMessageTimer Is Nothing Then
                _KONEMessageTimer = New System.Timers.Timer(100)
                AddHandler _KONEMessageTimer.Elapsed, AddressOf SendKONEMessage
            End If
            Return _KONEMessageTimer
        End Get
    End Property

    Private _KONEGlobalMaskTimer As Timers.Timer
    Private ReadOnly Property KONEGlobalMaskTimer As Timers.Timer
        Get
            If _KONEGlobalMaskTimer Is Nothing Then
                ' Repeats the global masks every 15 minutes through SendGlobalMasks.
                _KONEGlobalMaskTimer = New System.Timers.Timer(TimeSpan.FromMinutes(15).TotalMilliseconds)
                AddHandler _KONEGlobalMaskTimer.Elapsed, AddressOf SendGlobalMasks
            End If
            Return _KONEGlobalMaskTimer
        End Get
    End Property
#End Region

#Region "Server Encryption Settings"
    Private _listenPort As Integer
    Public ReadOnly Property ListenPort As Integer
        Get
            Return _listenPort
        End Get
    End Property

    Private _defaultKeyLength As Integer
    Public ReadOnly Property DefaultKeyLength As Integer
        Get
            Return _defaultKeyLength
        End Get
    End Property

    Private _defaultKey As String
    Public ReadOnly Property DefaultKey As String
        Get
            Return _defaultKey
        End Get
    End Property
#End Region

    Public ReadOnly Property OutputModuleSettings As OutputModule

    Public ReadOnly Property IsDGA As Boolean
        Get
            Return _isDGA
        End Get
    End Property

    Public Sub New(Optional ByVal Type As CommsType = CommsType.Regular)
        ' The startup log entry is written first. This server's identity is then resolved before
        ' anything that depends on ID, such as OutputModule and the type-specific settings.
        Call Commands.WriteSystemLog(Nothing, 15, Nothing)

        _id = CommsSettings.CheckIfCommsExists()
        ' No record yet: insert one with a fresh Guid, the machine name and listen port 3001. _id
        ' is assigned only after ExecuteNonQuery returns, so a failed insert throws out of the
        ' constructor with _id still Guid.Empty.
        If _id = Guid.Empty Then
            Using cn As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (@ID, @Name, @Port)", cn)
                    Dim g = Guid.NewGuid

                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, g))
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DAL.DbDataType.NVarChar, 50, Environment.MachineName))
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Port", DAL.DbDataType.Int, 4, 3001))

                    cn.Open()
                    cmd.ExecuteNonQuery()

                    _id = g
                End Using
            End Using
        End If

        SoftwareConnections.UpdateConnectionStatus(True, False)

        ' The three setting fields are passed to AppSettings, and nothing else in this class
        ' assigns them. AutoDisablePanels is read at the end of this constructor to decide whether
        ' the hourly timer starts.
        CommsSettings.AppSettings(_in17ByteMode, _autoDeleteOnExpiryType, _autoDisablePanels)
        _isDGA = CommsSettings.IsDGA()

        OutputModuleSettings = New OutputModule(ID)

        _type = Type
        ' The Regular type skips this block. Reverse loads the listen port and key settings.
        ' VirtualElevator may enable KONE, TKE, both or neither, because each is checked on its
        ' own.
        Select Case Type
            Case CommsType.Reverse
                Call CommsSettings.EncryptionSettings(ID, _listenPort, _defaultKeyLength, _defaultKey)

            Case CommsType.VirtualElevator
                ' Both KONE links are built and checked before any KONE timer starts, because the
                ' send and receive handlers use both connection objects.
                If CommsSettings.IsSetupForKONE(ID) Then
                    Call ErrorManagement.LogInfo("Virtual Elevator KONE Enabled")
                    SharedValues.isKONEIntegration = True
                    _KONEPrimaryConnection = New KONEConnection(Me, True)
                    KONE.IsConnected(KONEPrimaryConnection)
                    _KONEBackupConnection = New KONEConnection(Me, False)
                    KONE.IsConnected(KONEBackupConnection)
                    KONEHeartBeatTimer.Start()
                    KONEReceiveTimer.Start()
                    KONEMessageTimer.Start()
                    KONEGlobalMaskTimer.Start()
                End If

                ' An empty or whitespace TKE server IP leaves TKE off. The same value filters
                ' incoming packets in IsFromTKEServer and is the destination of every TKE send.
                _tkeServerIP = CommsSettings.GetTKEServerIP(ID)
                If Not String.IsNullOrWhiteSpace(_tkeServerIP) Then
                    Call ErrorManagement.LogInfo("Virtual Elevator TKE Enabled")
                    SharedValues.isTKEIntegration = True
                    ' Reading TKEUDPMessages binds UDP port 8040 on first use. This BeginReceive
                    ' starts the callback chain that TKEMessageReceived keeps re-arming.
                    TKEUDPMessages.BeginReceive(AddressOf TKEMessageReceived, Nothing)
                    TKEHeartBeatTimer.Start()
                    TKEMessageTimer.Start()
                End If
        End Select

        ' Only SQL Server Express databases are checked. At a DatabaseSize of 9.5 or more
        ' DatabaseFull is set, and nothing in this class clears it again.
        If DatabaseMaintenance.IsSQLServerExpress AndAlso DatabaseMaintenance.DatabaseSize >= 9.5 Then
            Me.DatabaseFull = True
        End If

        ' The general timers start last, after all settings are loaded. The panel timer starts
        ' only when AutoDisablePanels came back True.
        ConnectionStatusTimer.Start()
        ClockSyncTimer.Start()
        If AutoDisablePanels Then
            AutoDisablePanelsTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Runs a daily clock sync in the 04:00 hour. Example: if started on day D, _nextClockSync is
    ''' D. On D+1 at 04:00 the check D &lt; D+1 passes, Commands.MidNightSync runs and
    ''' _nextClockSync becomes D+1. Later ticks that day, including the rest of the 04:00 hour, then
    ''' skip the sync.
    ''' </summary>
    Private Sub MidNightSync()
        Try
            ' Disabling first stops further one-minute ticks while this one runs. The Finally
            ' block turns the timer back on through RestartUnlessStopped.
            ClockSyncTimer.Enabled = False
            If NextClockSync < Date.Today Then
                If Date.Now.Hour = 4 Then
                    Call Commands.MidNightSync(ID)
                    ' If Commands.MidNightSync throws, _nextClockSync is not advanced, so the sync
                    ' is tried again on the next tick within the same hour.
                    _nextClockSync = Today
                End If
            End If
        Catch ex As Exception
            ' Errors are logged only in debug mode. Otherwise they are swallowed, and the timer
            ' still restarts.
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        Finally
            RestartUnlessStopped(ClockSyncTimer)
        End Try
    End Sub

    ''' <summary>
    ''' Hourly call to sp_AutoDisablePanels for this server. It passes a fixed principal ID and the
    ''' machine name as the workstation, and waits for the procedure before the timer is turned back
    ''' on.
    ''' </summary>
    Private Sub ExecuteAutoDisablePanels()
        Try
            AutoDisablePanelsTimer.Enabled = False
            Using cn As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("sp_AutoDisablePanels", cn)
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CommsID", DAL.DbDataType.UniqueIdentifier, 16, ID))
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@PrincipalID", DAL.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Workstation", DAL.DbDataType.NVarChar, -1, Environment.MachineName))

                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        Finally
            RestartUnlessStopped(AutoDisablePanelsTimer)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the connection status every 10 seconds with the same values the constructor sends
    ''' at startup.
    ''' </summary>
    Private Sub UpdateLastSeen()
        Try
            ConnectionStatusTimer.Enabled = False
            SoftwareConnections.UpdateConnectionStatus(True, False)
        Catch ex As Exception
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        Finally
            RestartUnlessStopped(ConnectionStatusTimer)
        End Try
    End Sub

    ''' <summary>
    ''' The timers turn themselves off while a tick runs. Once StopTimers has run, a tick that
    ''' ends afterwards leaves its timer off.
    ''' </summary>
    Private Sub RestartUnlessStopped(timer As Timers.Timer)
        SyncLock _timersLock
            If Not _timersStopped Then timer.Enabled = True
        End SyncLock
    End Sub

    Public Sub DeleteFailedServerPackages()
        CommsSettings.DeleteFailedServerPackages()
    End Sub

    ''' <summary>
    ''' Sets the stop flag before stopping the timers, so a tick already running cannot turn its
    ''' timer back on in its Finally block. KONE and TKE cleanup depend on the shared integration
    ''' flags, not on this instance's type.
    ''' </summary>
    Public Sub StopTimers()
        SyncLock _timersLock
            _timersStopped = True
        End SyncLock
        ConnectionStatusTimer.Stop()
        ClockSyncTimer.Stop()
        AutoDisablePanelsTimer.Stop()

        If SharedValues.isKONEIntegration = True Then
            KONEHeartBeatTimer.Stop()
            KONEReceiveTimer.Stop()
            KONEMessageTimer.Stop()
            KONEGlobalMaskTimer.Stop()

            ' Pending KONE messages are discarded, not sent, before both links are disconnected.
            KONEMsgs.Clear()

            KONE.Disconnect(KONEPrimaryConnection)
            KONE.Disconnect(KONEBackupConnection)
        End If

        If SharedValues.isTKEIntegration Then
            ' The receive callbacks do not log ObjectDisposedException or SocketException, which
            ' are the exceptions a closed client's pending receive ends with.
            TKEUDPHeartBeat.Close()
            TKEUDPMessages.Close()

            TKEHeartBeatTimer.Stop()
            TKEMessageTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' One FIFO holds every outgoing KONE message: heartbeats, global masks and anything passed to
    ''' AddToKONEMsgQueue. Access goes through Queue.Synchronized wrappers, which lock on the
    ''' queue's SyncRoot, so a new wrapper on each call still shares one lock.
    ''' </summary>
    Private _konemsgs As Queue
    Private ReadOnly Property KONEMsgs As Queue
        Get
            If _konemsgs Is Nothing Then
                _konemsgs = New Queue
            End If
            Return _konemsgs
        End Get
    End Property

    ''' <summary>
    ''' Returns False when KONE integration is off or the enqueue throws, and True once the message
    ''' is queued. A Nothing message is accepted here and skipped later by SendKONEMessage.
    ''' </summary>
    Public Function AddToKONEMsgQueue(msg As Byte()) As Boolean
        Try
            If KONEMsgs Is Nothing OrElse Not SharedValues.isKONEIntegration Then
                Return False
            Else
                Queue.Synchronized(KONEMsgs).Enqueue(msg)
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Works like the KONE version, except that a Nothing message is rejected up front and returns
    ''' False.
    ''' </summary>
    Public Function AddToTKEMsgQueue(msg As Byte()) As Boolean
        Try
            If TKEMsgs Is Nothing OrElse Not SharedValues.isTKEIntegration OrElse msg Is Nothing Then
                Return False
            Else
                Queue.Synchronized(TKEMsgs).Enqueue(msg)
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Private ReadOnly _sendKONELock As New Object

    ''' <summary>
    ''' Runs every 100 ms with AutoReset on, so a tick can start while the last one is still
    ''' sending; a lock taken with Monitor.TryEnter makes that tick return at once. Only one
    ''' message is sent per tick, so at most about ten go out each second. Each message goes to every link that has a
    ''' heartbeat and reports connected, so primary and backup get the same stream.
    ''' </summary>
    Private Sub SendKONEMessage()
        ' Count and Dequeue are separate calls. The lock stops two ticks from dequeuing between
        ' each other's Count and Dequeue.
        If Not KONEMsgs Is Nothing AndAlso Monitor.TryEnter(_sendKONELock) Then
            Try
                If Queue.Synchronized(KONEMsgs).Count > 0 Then
                    Dim msg As Byte() = Queue.Synchronized(KONEMsgs).Dequeue
                    ' The message is already out of the queue, so if neither link qualifies it is
                    ' dropped, not retried.
                    If Not msg Is Nothing Then
                        If KONEPrimaryConnection.HasHeartBeat Then
                            If KONE.IsConnected(KONEPrimaryConnection) Then
                                Try
                                    Call KONEPrimaryConnection.Sock.Send(msg)
                                Catch ex As Exception
                                    Call KONEPrimaryConnection.Sock.Shutdown(Sockets.SocketShutdown.Both)
                                    Call KONEPrimaryConnection.Sock.Disconnect(True)
                                    KONEPrimaryConnection.HasHeartBeat = False
                                End Try
                            End If
                        End If

                        If KONEBackupConnection.HasHeartBeat Then
                            If KONE.IsConnected(KONEBackupConnection) Then
                                Try
                                    Call KONEBackupConnection.Sock.Send(msg)
                                Catch ex As Exception
                                    Call KONEBackupConnection.Sock.Shutdown(Sockets.SocketShutdown.Both)
                                    Call KONEBackupConnection.Sock.Disconnect(True)
                                    KONEBackupConnection.HasHeartBeat = False
                                End Try
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                If SharedValues.Debug Then
                    ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                End If
            Finally
                Monitor.Exit(_sendKONELock)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Every 15 minutes repeats the site's global DOP and COP masks (connected and disconnected, from
    ''' KONEGLobalMask) that the links send when their heartbeat arrives, through the message queue.
    ''' </summary>
    Private Sub SendGlobalMasks()
        Try
            ' When this server has no site, no masks are queued this time, and the next try is 15
            ' minutes later.
            Dim SiteId As Guid = KONE.GetSite_ID(ID)
            If Equals(SiteId, Guid.Empty) Then Exit Sub

            ' Queued in the order DOP connected, DOP disconnected, COP connected, COP
            ' disconnected. Each AddToKONEMsgQueue result is ignored.
            For Each Mask As MaskType In {MaskType.DOP, MaskType.COP}
                AddToKONEMsgQueue(KONE.Global_Mask(SiteId, Mask, State.Connected))
                AddToKONEMsgQueue(KONE.Global_Mask(SiteId, Mask, State.Disconnected))
            Next
        Catch ex As Exception
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        End Try
    End Sub

    Private Sub SendHeartBeat()
        AddToKONEMsgQueue(KONE.HeartBeat())
    End Sub

    ''' <summary>
    ''' Reads both links at the same time. Parallel.Invoke returns only after both Receive calls
    ''' finish, so a tick lasts as long as the slower link.
    ''' </summary>
    Private Sub KONEReceive()
        Parallel.Invoke(Sub() KONE.Receive(KONEPrimaryConnection),
                        Sub() KONE.Receive(KONEBackupConnection))
    End Sub

    ''' <summary>
    ''' The received payload is discarded; this callback only keeps a receive pending on port 8039.
    ''' The endpoint argument just gives EndReceive a place to write the sender.
    ''' </summary>
    Private Sub TKEHeartBeatReceived(ar As IAsyncResult)
        Try
            TKEUDPHeartBeat.EndReceive(ar, New Net.IPEndPoint(Net.IPAddress.Any, 8039))

        Catch ex As Exception
            If TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is Net.Sockets.SocketException Then

            Else
                Call ErrorManagement.LogError($"TKE Heart Beat Received: {ex.ToString}")
            End If
        Finally
            ' Re-arms only while the client and its socket exist. Each completed receive, failed
            ' or not, posts the next one.
            If TKEUDPHeartBeat IsNot Nothing AndAlso TKEUDPHeartBeat.Client IsNot Nothing Then
                TKEUDPHeartBeat.BeginReceive(AddressOf TKEHeartBeatReceived, Nothing)
            End If
        End Try
    End Sub

    Private Sub TKEMessageReceived(ar As IAsyncResult)
        Try
            ' EndReceive overwrites remoteEP with the sender's address and port, so the 8040 here
            ' is never what IsFromTKEServer sees.
            Dim remoteEP As New Net.IPEndPoint(Net.IPAddress.Any, 8040)
            Dim responseData As Byte() = TKEUDPMessages.EndReceive(ar, remoteEP)
            ' Packets from any other host, and packets shorter than 5 bytes, are dropped without a
            ' reply. Byte 4 holds the command code, so 5 bytes is the least that can be read.
            If Not IsFromTKEServer(remoteEP) Then
                ' Discard message not sent by the configured TKE server
            ElseIf responseData.Length < 5 Then
                ' Discard invalid message
            Else
                ' Only ESStatus and DispatchEvent are handled, and any other command gets no
                ' acknowledgement. Both handled commands are acknowledged first, by queuing the
                ' reply for SendTKEMessage rather than sending it here.
                Select Case CType(responseData(4), TKECommands)
                    Case TKECommands.ESStatus
                        AddToTKEMsgQueue(TKE.CreateElevatorAck(responseData))

                        Dim es As New TKEESStatusCommand(responseData)
                        ' A configuration reply is queued only when Status is 1 and LandingNumber
                        ' is not 255. Otherwise only the acknowledgement goes back.
                        If es.Status = 1 AndAlso es.LandingNumber <> 255 Then
                            AddToTKEMsgQueue((New TKEESConfigurationCommand(es)).XSerialize)
                        End If

                    Case TKECommands.DispatchEvent
                        AddToTKEMsgQueue(TKE.CreateElevatorAck(responseData))
                        TKE.ProcessSelectedDestination(responseData)

                End Select
            End If
        Catch ex As Exception
            If TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is Net.Sockets.SocketException Then

            Else
                Call ErrorManagement.LogError($"TKE Message Received: {ex.ToString}")
            End If
        Finally
            If TKEUDPMessages IsNot Nothing AndAlso TKEUDPMessages.Client IsNot Nothing Then
                TKEUDPMessages.BeginReceive(AddressOf TKEMessageReceived, Nothing)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Compares the sender against the configured TKE server. IPv4-mapped IPv6 addresses are
    ''' reduced to plain IPv4 on both sides, so the mapped form of the server's IPv4 address still
    ''' matches. A value that parses as an IP is compared directly. Anything else is resolved as a
    ''' host name on every packet and matches if any returned address equals the sender. A
    ''' resolution failure counts as not from the server.
    ''' </summary>
    Private Function IsFromTKEServer(remote As Net.IPEndPoint) As Boolean
        If remote Is Nothing OrElse String.IsNullOrWhiteSpace(_tkeServerIP) Then Return False
        Dim remoteAddress As Net.IPAddress = remote.Address
        If remoteAddress.IsIPv4MappedToIPv6 Then remoteAddress = remoteAddress.MapToIPv4()
        Dim configured As Net.IPAddress = Nothing
        If Net.IPAddress.TryParse(_tkeServerIP.Trim(), configured) Then
            If configured.IsIPv4MappedToIPv6 Then configured = configured.MapToIPv4()
            Return configured.Equals(remoteAddress)
        End If
        Try
            For Each addr As Net.IPAddress In Net.Dns.GetHostAddresses(_tkeServerIP.Trim())
                If addr.IsIPv4MappedToIPv6 Then addr = addr.MapToIPv4()
                If addr.Equals(remoteAddress) Then Return True
            Next
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
        Return False
    End Function

    Private _tkeHBTimer As Timers.Timer
    Private ReadOnly Property TKEHeartBeatTimer As Timers.Timer
        Get
            If _tkeHBTimer Is Nothing Then
                ' AutoReset is off, so the timer fires once per Start. SendTKEHeartBeat restarts
                ' it when done, which makes the 3 seconds the gap between sends rather than a
                ' fixed rate.
                _tkeHBTimer = New Timers.Timer()
                _tkeHBTimer.Interval = TimeSpan.FromSeconds(3).TotalMilliseconds
                _tkeHBTimer.AutoReset = False

                AddHandler _tkeHBTimer.Elapsed, AddressOf SendTKEHeartBeat
            End If

            Return _tkeHBTimer
        End Get
    End Property

    Private _tkeMessageTimer As Timers.Timer
    Private ReadOnly Property TKEMessageTimer As Timers.Timer
        Get
            If _tkeMessageTimer Is Nothing Then
                _tkeMessageTimer = New Timers.Timer()
                ' One-shot 100 ms tick that SendTKEMessage restarts after each drain, so two
                ' drains never run at once.
                _tkeMessageTimer.Interval = 100
                _tkeMessageTimer.AutoReset = False

                AddHandler _tkeMessageTimer.Elapsed, AddressOf SendTKEMessage
            End If

            Return _tkeMessageTimer
        End Get
    End Property

    Private _tkeUDPHeartBeat As Net.Sockets.UdpClient
    Private ReadOnly Property TKEUDPHeartBeat As Net.Sockets.UdpClient
        Get
            If _tkeUDPHeartBeat Is Nothing Then
                ' Binding port 8039 and posting the first receive happen together on first access,
                ' so reading this property starts the heartbeat listener.
                _tkeUDPHeartBeat = New Net.Sockets.UdpClient(8039)

                _tkeUDPHeartBeat.BeginReceive(AddressOf TKEHeartBeatReceived, Nothing)
            End If

            Return _tkeUDPHeartBeat
        End Get
    End Property

    Private _tkeUDPMessages As Net.Sockets.UdpClient
    Private ReadOnly Property TKEUDPMessages As Net.Sockets.UdpClient
        Get
            If _tkeUDPMessages Is Nothing Then
                ' Only binds port 8040; the constructor starts the receive loop.
                _tkeUDPMessages = New Net.Sockets.UdpClient(8040)

            End If

            Return _tkeUDPMessages
        End Get
    End Property

    Private _tkeMsgs As Queue
    Private ReadOnly Property TKEMsgs As Queue
        Get
            If _tkeMsgs Is Nothing Then
                _tkeMsgs = New Queue
            End If
            Return _tkeMsgs
        End Get
    End Property

    Private _tkeServerIP As String
    Public ReadOnly Property TKEServerIP As String
        Get
            Return _tkeServerIP
        End Get
    End Property

    ''' <summary>
    ''' Sends every queued message in one tick, each through a new UdpClient to port 8041 on the TKE
    ''' server. An exception ends the drain for this tick, and messages still queued go out on the
    ''' next one.
    ''' </summary>
    Private Sub SendTKEMessage()
        Try
            While Queue.Synchronized(TKEMsgs).Count > 0
                Dim msg As Byte() = Queue.Synchronized(TKEMsgs).Dequeue
                If Not msg Is Nothing Then
                    Using client As New Net.Sockets.UdpClient
                        client.Send(msg, msg.Length, _tkeServerIP, 8041)
                    End Using
                End If
            End While

        Catch ex As Exception
            Call ErrorManagement.LogError($"TKE Message Send: {ex.ToString}")
        Finally
            RestartUnlessStopped(_tkeMessageTimer)
        End Try
    End Sub

    Private Sub SendTKEHeartBeat()
        Try
            ' The heartbeat is a fixed three-byte payload of zeros sent to port 8038.
            Dim msg As Byte() = New Byte(2) {}
            Using client As New Net.Sockets.UdpClient
                client.Send(msg, msg.Length, _tkeServerIP, 8038)
            End Using
        Catch ex As Exception
            Call ErrorManagement.LogError($"TKE Heart Beat Send: {ex.ToString}")
        Finally
            RestartUnlessStopped(_tkeHBTimer)
        End Try
    End Sub

End Class
