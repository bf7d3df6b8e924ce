' Builds the command strings that are sent to control panels and queues the configuration packages
' uploaded to them. Live commands such as unlock, lock, card count, floor control and clock sync
' follow one pattern: GsAssembleDataPackage or a sibling builds a package, Senddata writes it over
' the active link, and CheckAck or ReceiveDataPkg decides the result. The active link is chosen by
' OpenNICPort or OpenComPort, which set the shared usingnic flag and manage the shared Socket or
' valvivioSerialPort. The SetUpload and AssignTimeZones methods read database rows and turn them
' into fixed-length character strings, one character per byte. Each string goes to CreatePackage
' with a memory location and a length. LoadGroup builds per-reader or per-floor group strings, and
' CreateGroupPackage and CreateElevGroupPackage cut them into escaped, checksummed chunks.
Imports System.Data.Common

Public Class Commands

    ''' <summary>
    ''' Queues a package for each eligible panel of one communications server, then clears old
    ''' package history. Comms_ID is only read and filters the panels. The two steps use separate
    ''' connections. If the first batch throws, the exception leaves the method and the history
    ''' cleanup is skipped.
    ''' </summary>
    Friend Shared Sub MidNightSync(ByRef Comms_ID As Guid)
        ' The whole batch runs on the server. A cursor walks panels that are not deleted, whose
        ' DeviceStatus is not 1, whose CommsType is 0 or 1 and whose Type is 13 or 14. For each
        ' panel it calls InsertServerPackage with a fresh NEWID, RequestedAction 9 and
        ' MemoryLocation 32865. Inside the EXEC, "@ID =" names the procedure's own parameter and
        ' receives @NewID. Only the WHERE filter reads the client-supplied @ID. A panel with no
        ' DeviceStatus row or no matching CommunicationServers row is dropped by the inner joins.
        Dim tmpMidNightSyncSQL As String = "DECLARE @PanelID uniqueidentifier; " &
            "DECLARE @SiteID uniqueidentifier; " &
            "DECLARE @NewID uniqueidentifier; " &
            "Declare PanelCursor CURSOR FOR " &
            "SELECT Panel.ID, Panel.Site_ID " &
            "FROM Panel " &
            "INNER JOIN DeviceStatus ds " &
            "ON ds.Device_ID = Panel.ID " &
            "INNER JOIN CommunicationServers " &
            "On CommunicationServers.ID = Panel.CommsLocation " &
            "WHERE Panel.Deleted = 0 " &
            "And ds.[Status] <> 1 " &
            "AND (Panel.CommsType = 1 OR Panel.CommsType = 0) " &
            "AND CommunicationServers.ID = @ID " &
            "AND Panel.[Type] IN (13, 14); " &
            "OPEN PanelCursor " &
            "FETCH NEXT FROM PanelCursor INTO @PanelID, @SiteID " &
            "WHILE @@FETCH_STATUS = 0 " &
            "BEGIN " &
            "SET @NewID = NEWID(); " &
            "EXEC [InsertServerPackage] @ID = @NewID, @Site_ID = @SiteID, @Panel_ID = @PanelID, @RequestedAction = 9, @MemoryLocation = 32865; " &
            "FETCH NEXT FROM PanelCursor INTO  @PanelID, @SiteID " &
            "END " &
            "CLOSE PanelCursor " &
            "DEALLOCATE PanelCursor"

        ' Both the connection and the command are disposed when the Using block ends, including
        ' when ExecuteNonQuery throws.
        Using cnLoop As DbConnection = DAL.Common.GetNewConnection(),
            cmSelect As DbCommand = DAL.Common.GetNewCommand(tmpMidNightSyncSQL, cnLoop)

            ' The size of 16 matches the byte length of a GUID. The same pattern is used for every
            ' uniqueidentifier parameter in this class.
            cmSelect.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, Comms_ID))

            cnLoop.Open()
            cmSelect.ExecuteNonQuery()
            cnLoop.Close()
        End Using

        ' The age test uses the server's UTC clock, so DateCreated is compared as UTC. Rows older
        ' than 24 hours at the moment the statement runs are removed.
        Using CleanupConn As DbConnection = DAL.Common.GetNewConnection(),
            cmCleanup As DbCommand = DAL.Common.GetNewCommand("DELETE FROM ServerPackageHistory " &
                "WHERE DateCreated < DATEADD(Hour, -24, GETUTCDATE());", CleanupConn)

            CleanupConn.Open()
            cmCleanup.ExecuteNonQuery()
            CleanupConn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Writes one SystemTransaction row and never throws. Any failure, including a Site_ID that is
    ''' not GUID text, is caught and logged only when SharedValues.Debug is set. The row's
    ''' ObjectString and Workstation both receive the machine name. ObjectType is always 'Comms',
    ''' and the principal column gets a fixed GUID literal.
    ''' </summary>
    Public Shared Sub WriteSystemLog(ByVal Site_ID As String, ByVal SysTransType As Integer, ByVal Description As String)
        Try
            Dim strSQL As String
            ' In VB a string compared with Nothing also matches the empty string. A Nothing
            ' description is replaced so that the NVarChar parameter always carries a value.
            If Description = Nothing Then
                Description = String.Empty
            End If

            ' This test is true for both Nothing and "", so an empty Site_ID takes the insert
            ' without a Site_ID column. The later "Is Nothing" check then leaves @Site_ID unset,
            ' which this statement does not use.
            If Site_ID = Nothing Then
                strSQL = "INSERT INTO SystemTransaction (ID, " &
                    "TransactionDate, " &
                    "Type, " &
                    "ObjectType, " &
                    "ObjectString, " &
                    "ValvivioPrincipal_ID, " &
                    " Workstation, " &
                    " DescriptionFormat) " &
                    "VALUES (NEWID(), " &
                    "@DateTime, " &
                    "@SysTransType, " &
                    "'Comms', " &
                    "@Workstation, " &
                    "'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', " &
                    "@Workstation, " &
                    "@Description)"
            Else
                strSQL = "INSERT INTO SystemTransaction (ID, " &
                    "Site_ID, " &
                    " TransactionDate, " &
                    " Type, " &
                    "ObjectType, " &
                    "ObjectString, " &
                    "ValvivioPrincipal_ID, " &
                    " Workstation, " &
                    " DescriptionFormat) " &
                    "VALUES (NEWID(), " &
                    "@Site_ID, " &
                    "@DateTime, " &
                    "@SysTransType, " &
                    "'Comms', " &
                    "@Workstation, " &
                    "'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', " &
                    "@Workstation, " &
                    "@Description)"
            End If

            Using cnTransactionScope As DbConnection = DAL.Common.GetNewConnection, cmTransactionScope As DbCommand = DAL.Common.GetNewCommand(strSQL, cnTransactionScope)
                ' The timestamp is UTC now, formatted as "yyyy-MM-dd HH:mm:ss" text and sent with
                ' a DateTime type. Fractions of a second are dropped, so 14:05:09.870 UTC is
                ' stored as 14:05:09.
                cmTransactionScope.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
                cmTransactionScope.Parameters.Add(DAL.Common.CreateParameterWithValue("@SysTransType", DAL.DbDataType.Int, 4, SysTransType))
                cmTransactionScope.Parameters.Add(DAL.Common.CreateParameterWithValue("@Description", DAL.DbDataType.NVarChar, -1, Description))
                cmTransactionScope.Parameters.Add(DAL.Common.CreateParameterWithValue("@Workstation", DAL.DbDataType.NVarChar, -1, Environment.MachineName))
                If Not Site_ID Is Nothing Then
                    ' New Guid throws on text that is not a GUID. The outer Catch absorbs that,
                    ' and no row is written.
                    cmTransactionScope.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, New Guid(Site_ID)))
                End If
                cnTransactionScope.Open()

                cmTransactionScope.ExecuteNonQuery()
                cnTransactionScope.Close()
            End Using
        Catch ex As Exception
            If SharedValues.Debug Then
                ' The format puts the exception text first, then the stack trace, each followed by
                ' a newline. That is why {1} and {2} are placed around {0}.
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes the shared Socket a connected TCP link to IP:Port. An existing socket is reused only
    ''' while it is alive and already aimed at the same address and port; otherwise it is shut down
    ''' and replaced. Port is text and is converted with CDbl for the comparison and CInt for the
    ''' connect. Connection errors are logged as info inside, an outer Catch swallows everything
    ''' else, and a final check logs a single error when no connection exists.
    ''' </summary>
    Friend Shared Sub OpenNICPort(ByVal IP As String, ByVal Site_ID As Guid, ByVal Port As String, ByVal commsObj As Comms)
        Try
            ' Marks the network as the active link; OpenComPort clears the flag again.
            usingnic = True
            ' A socket that reports Connected but has been closed by the peer is shut down here so
            ' the endpoint check below sees it as disconnected.
            If Not IsConnectionAlive(Socket) Then
                If Socket.Connected Then
                    CloseSocket(Socket)
                End If

            End If

            If Socket.Connected Then
                If TypeOf Socket.RemoteEndPoint Is Net.IPEndPoint Then
                    Dim curEndPoint As Net.IPEndPoint = CType(Socket.RemoteEndPoint, Net.IPEndPoint)
                    ' The remote address is compared as text with the IP argument, so the same
                    ' host written differently (for example with leading zeros) counts as a
                    ' different endpoint and forces a reconnect.
                    If curEndPoint.Address.ToString <> IP OrElse curEndPoint.Port <> CDbl(Port) Then
                        CloseSocket(Socket)
                    End If
                End If
            End If

            If Not Socket.Connected Then
                ' CloseSocket is called even on a disconnected socket. Its own Try blocks absorb
                ' the errors that Shutdown and Disconnect raise in that state.
                CloseSocket(Socket)
                ' Every new socket gets 5000 ms send and receive timeouts, so blocking reads and
                ' writes on this link fail after five seconds rather than hanging.
                Socket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp) With {.ReceiveTimeout = 5000,
                    .SendTimeout = 5000}
                Try
                    Socket.Connect(IP, CInt(Port))
                    ' With encryption enabled, the vector is initialised from the comms object's
                    ' ID and sent right after connecting. The peer therefore receives it before
                    ' any package sent through Senddata.
                    If Socket.Connected AndAlso SharedValues.Encryption Then
                        Encryption.InitEncryption(ThreadEncryptVector, commsObj.ID)
                        Socket.Send(ThreadEncryptVector)
                    End If
                Catch ex As Exception
                    ' Connect failures such as a refused or timed-out connection are logged at
                    ' info level only. The final Connected check below is what produces the error
                    ' entry.
                    ErrorManagement.LogInfo(ex.Message)
                End Try
            End If
        Catch
        End Try

        ' This runs outside both Try blocks, so it reports a failure whichever path left the
        ' socket disconnected.
        If Not Socket.Connected Then
            ErrorManagement.LogError(String.Format("Failed to open Network Port : {0}:{1}", IP, Port))
        End If

    End Sub

    ''' <summary>
    ''' Poll with a 1 microsecond wait and SelectRead returns True when data is waiting or when the
    ''' connection has been closed or reset. Readable with zero bytes available is treated as a
    ''' closed connection and returns False. So does any SocketException. Any other case, including
    ''' pending unread data, counts as alive.
    ''' </summary>
    Private Shared Function IsConnectionAlive(ByVal socket As System.Net.Sockets.Socket) As Boolean
        Try
            Return Not (socket.Poll(1, System.Net.Sockets.SelectMode.SelectRead) AndAlso socket.Available = 0)
        Catch ex As System.Net.Sockets.SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shuts down both directions, then disconnects with reuse allowed. Each step has its own Try,
    ''' so a failed Shutdown on an unconnected socket still lets Disconnect run, and neither error
    ''' reaches the caller.
    ''' </summary>
    Private Shared Sub CloseSocket(ByVal socket As System.Net.Sockets.Socket)
        Try
            socket.Shutdown(Net.Sockets.SocketShutdown.Both)
        Catch ex As Exception

        End Try
        Try
            socket.Disconnect(True)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens valvivioSerialPort with no parity, 8 data bits and one stop bit, at 57600 for
    ''' PortSpeed 0 or 115200 for PortSpeed 1. Any other PortSpeed leaves the settings Nothing.
    ''' </summary>
    Friend Shared Sub OpenComPort(ByVal Port As Integer, ByVal PortSpeed As Integer, ByVal Site_ID As Guid)

        Dim tmpSPS As String = Nothing
        usingnic = False

        ' The port properties below are set on every call, before the early exit that keeps an
        ' already matching open port.
        With valvivioSerialPort

            ' The settings text is baud, parity, data bits, stop bits. For example, PortSpeed 1
            ' gives "115200,n,8,1".
            Select Case PortSpeed
                Case 0
                    tmpSPS = "57600,n,8,1"
                Case 1
                    tmpSPS = "115200,n,8,1"
            End Select
            ' From here every runtime error in this method is skipped and execution continues.
            ' Only error number 380 is checked afterwards and logged; any other failure to open
            ' passes silently.
            On Error Resume Next
            .NullDisgard = False
            .EOFChar = 255
            ' An open port is left untouched when both the settings text and the port number
            ' already match. Otherwise it is closed so that CommPort and Settings can be
            ' reassigned before it is reopened.
            If .PortOpen = True Then
                If .Settings = tmpSPS And .CommPort = Port Then
                    Exit Sub
                Else
                    .PortOpen = False
                End If
            End If
            .Settings = tmpSPS
            .CommPort = Port
            .PortOpen = True
            ' Err keeps the last error raised under On Error Resume Next, so a 380 from any of the
            ' assignments above leads to this log entry.
            If Err.Number = 380 Then
                ErrorManagement.LogError(String.Format("Communications Error 380: : {0}", Port))
            End If
        End With

    End Sub

    Friend Shared Function UnlockUnit(ByVal p As Panel, Password As String) As Boolean
        ' *************************************************************************************************
        ' *
        ' *        Function Name: UnlockUnit
        ' *
        ' *        Description: Unlock a control unit.
        ' *
        ' *        Passed Variables:
        ' *                         p:             panel of the control unit to unlock
        ' *                         Password:      Password to use to unlock the unit
        ' *
        ' *        Returned Variables:
        ' *                           TRUE:       COMMUNICATION SUCCESS
        ' *                           FALSE:      COMMUNICATION FAILED
        ' *
        ' ****************************************************************************************

        Dim Packagedata As String

        ' The opcode is chosen in this order: DGA_GO_ONLINE when the panel's parent is DGA, else
        ' Go_ONLINE_LOW for an SDAC panel, else GO_ONLINE. Serial and password are packed with it.
        Packagedata = GsAssembleDataPackage(If(p.Parent.IsDGA, Enums.OptCodes.DGA_GO_ONLINE, If(p.Type = Enums.PanelType.SDAC, Enums.OptCodes.Go_ONLINE_LOW, Enums.OptCodes.GO_ONLINE)), p.Serial, Password)
        ' CancelPackage runs between building the package and sending it. LockUnit uses the same
        ' order, while TriggerCardCount calls it before building.
        CancelPackage()

        ' CheckAck is consulted only after a successful send. A failed send returns False without
        ' waiting for an acknowledgement.
        If Senddata(Packagedata) Then
            Return CheckAck()
        Else
            Return False
        End If

    End Function

    Friend Shared Function LockUnit(ByRef SerialNumber As String) As Boolean
        ' *************************************************************************************************
        ' *
        ' *        Function Name: LockUnit
        ' *
        ' *        Description: lock a control unit
        ' *
        ' *        Passed Variables:
        ' *                         SerialNumber:  serial number of the control unit to lock
        ' *
        ' *        Returned Variables:
        ' *                           TRUE:       COMMUNICATION SUCCESS
        ' *                           FALSE:      FAILED TO OPEN COMMUNICATION
        ' *
        ' *        Modules called by this program:
        ' *                           GsAssembleDataPackage
        ' *                           CheckAck
        ' *
        '*****************************************************************************************

        Dim Packagedata As String

        ' Going offline carries the serial number only; the password field is the empty string.
        Packagedata = GsAssembleDataPackage(Enums.OptCodes.GO_OFFLINE, SerialNumber, "")
        CancelPackage()

        If Senddata(Packagedata) Then
            Return CheckAck()
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Queues password and related settings for one panel, but only when the panel has a non-empty
    ''' stored password; otherwise nothing at all is queued. The steps are: the password block at
    ''' 1288; for ACU types other than 3, 10 and 12, the mode-switch and reader-jumper pair at 246;
    ''' and then the anti-passback reset time at 151. Site_ID and Panel_ID are ByRef but only read.
    ''' </summary>
    Friend Shared Sub SetUploadACUPassword(ByRef Site_ID As Guid, ByRef Panel_ID As Guid, ByVal ACUType As Integer)
        Dim sParBuff As String
        Dim spassword As String = ""

        Using cnConn As DbConnection = DAL.Common.GetNewConnection(),
                cmSelect As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Password FROM Panel WHERE ID = @Panel_ID", cnConn)

            cmSelect.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
            cnConn.Open()

            Using drData As DbDataReader = cmSelect.ExecuteReader
                If drData.HasRows Then
                    drData.Read()
                    ' Only the first row is read; TOP 1 already limits the result.
                    spassword = drData("Password")
                End If
            End Using

            cnConn.Close()
        End Using

        If Not String.IsNullOrEmpty(spassword) Then

            sParBuff = ""
            Dim [sByte] As String = Nothing
            ' Trailing spaces are removed and a carriage return is appended. For example, "1234  "
            ' becomes "1234" plus CR, which PadN then pads using 7.
            Dim sTrim As String = RTrim(spassword) & Chr(13)

            Dim spad As String = PadN(sTrim, 7)

            ' The ETX character closes the password text. CreatePackage is told the block is 8
            ' bytes long.
            [sByte] = spad & Chr(Enums.PackageCodes.ETX)
            CreatePackage(Enums.PackageType.SETPANEL_NEWPASSWORD, 1288, 0, 8, sParBuff, [sByte], Panel_ID, Site_ID)

            ' For ACU types 3, 10 and 12 the method stops after the password package, so neither
            ' the mode switches nor the anti-passback reset time are queued for them.
            Select Case ACUType
                Case 3, 10, 12
                    Exit Sub
            End Select

            ' THE MODESWITCHES.
            Dim ModeSwitches As Byte = 0
            ' When the ReaderJumpers column is null this default is used as is.
            Dim ReaderJumpers As String = "00111111"

            Dim PanelData As New DataTable
            Using cmSelect As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 * " &
        "FROM Panel " &
        "WHERE ID = @Panel_ID " &
        "")
                cmSelect.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                Call DAL.Common.FillDataTable(cmSelect, PanelData)
            End Using
            Try
                If PanelData.Rows.Count > 0 Then
                    Dim Row As DataRow = PanelData.Rows(0)
                    If Row IsNot Nothing Then
                        If Row("IOCBComms") = True Then ModeSwitches = ModeSwitches Xor 128
                        If Row("CardCountdown") = True Then ModeSwitches = ModeSwitches Xor 64
                        If Row("LockdownLED") = True Then ModeSwitches = ModeSwitches Xor 32
                        If Row("ReaderLED") = True Then ModeSwitches = ModeSwitches Xor 16
                        If Row("ExtendedEntryRelay") = True Then ModeSwitches = ModeSwitches Xor 8
                        If Row("CardLockoutSkip") = True Then ModeSwitches = ModeSwitches Xor 4
                        ' SupervisionMode 0 sets both low bits (value 3), 1 sets only bit 2, and
                        ' any other value leaves them clear. For example, IOCBComms and ReaderLED
                        ' set with SupervisionMode 1 give 128 + 16 + 2 = 146.
                        Select Case Row("SupervisionMode")
                            Case 0
                                ModeSwitches = ModeSwitches Xor 1 Xor 2
                            Case 1
                                ModeSwitches = ModeSwitches Xor 2
                        End Select
                        If Not IsDBNull(Row("ReaderJumpers")) Then
                            ' The stored jumper text is brought to six characters by ZPad. Each
                            ' "0" is then turned into "1" and each "1" into "0"; any other
                            ' character is left alone.
                            ReaderJumpers = ZPad(Row("ReaderJumpers").ToString, 6)
                            For k As Integer = 1 To 6
                                If Mid(ReaderJumpers, k, 1) = "0" Then
                                    Mid(ReaderJumpers, k, 1) = "1"
                                ElseIf Mid(ReaderJumpers, k, 1) = "1" Then
                                    Mid(ReaderJumpers, k, 1) = "0"
                                End If
                            Next
                            ' The "01" prefix makes the eight-character binary text handed to
                            ' calcbin2den. For example, stored "101000" is inverted to "010111"
                            ' and sent as "01010111".
                            ReaderJumpers = "01" & ReaderJumpers
                        End If
                    Else
                        ModeSwitches = ModeSwitches Xor 1 Xor 2
                    End If

                    ' The two characters are the mode-switch value and the converted jumper text,
                    ' queued as a 2-byte block at 246. Nothing is queued here when the Panel row
                    ' is missing.
                    [sByte] = ChrW(ModeSwitches) & ChrW(calcbin2den(ReaderJumpers))
                    CreatePackage(Enums.PackageType.SETPANEL_NEWPASSWORD, 246, 0, 2, sParBuff, [sByte], Panel_ID, Site_ID)
                End If
            Catch ex As Exception
                Throw ex
            Finally
                ' The DataTable is disposed whether the block completes or throws.
                PanelData.Dispose()
            End Try

            ' [sByte] is cleared before the Site lookup. If no Site row exists it is still Nothing
            ' when the reset-timer package is queued.
            [sByte] = Nothing
            sParBuff = Nothing

            ' ANTIPASS BACK RESET TIME.
            Using cnConn As DbConnection = DAL.Common.GetNewConnection(),
                cmSelect As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 ResetAntiPassbackTime FROM Site WHERE ID = @Site_ID", cnConn)

                cmSelect.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                cnConn.Open()

                Using drData As DbDataReader = cmSelect.ExecuteReader
                    If drData.HasRows Then
                        drData.Read()
                        ' A stored -1 is sent as 255. Any other value is sent directly as a
                        ' character code, so 30 minutes becomes ChrW(30).
                        If drData("ResetAntiPassbackTime") = -1 Then
                            [sByte] = ChrW(255)
                        Else
                            [sByte] = ChrW(drData("ResetAntiPassbackTime"))
                        End If
                    End If
                End Using

                cnConn.Close()
            End Using
            ' The anti-passback reset time is queued as a 1-byte block at 151. sParBuff is Nothing
            ' at this point.
            CreatePackage(Enums.PackageType.SetAntiPassBackResetTimer, 151, 0, 1, sParBuff, [sByte], Panel_ID, Site_ID)

        End If

    End Sub

    ''' <summary>
    ''' Asks a unit to run its card count and returns True only when the send, the reply and the
    ''' verification all succeed. ByRef SerialNumber and Password are passed on to the helpers as
    ''' they are.
    ''' </summary>
    Friend Shared Function TriggerCardCount(ByRef SerialNumber As String, ByRef Password As String) As Boolean
        '*************************************************************
        '*
        '*		Procedure Name: TriggerCardCount
        '*
        '*		Description: This procedure triggers the card count of the unit.
        '*
        '*		Parameters: SerialNumber, Password.
        '*
        '*************************************************************

        Dim sParBuff As String
        ' DataLen is filled by ReceiveDataPkg and then handed to VerifyData as the reply length.
        Dim DataLen As Long
        Dim Valvivio_Again As Integer
        Dim comms_error As Boolean

        ' Unlike UnlockUnit and LockUnit, any pending package is cancelled before this one is
        ' built.
        CancelPackage()

        sParBuff = GsAssembleDataPackage(Enums.OptCodes.TRIGGER_CARDCOUNT, SerialNumber, Password)

        ' Despite its name, comms_error holds True when the send succeeded. It is later
        ' overwritten with the receive result.
        comms_error = Senddata(sParBuff)


        If comms_error = True Then
            '***************************************************
            ' REPLY SENT RECEVICE IT FOR VERIFICATION.
            '***************************************************
            comms_error = ReceiveDataPkg(SerialNumber, DataLen)
            ' A failed receive sets Valvivio_Again to -1 so the check below forces False.
            If comms_error = False Then
                Valvivio_Again = -1
                sParBuff = Nothing
            Else
                ' VerifyData receives Valvivio_Again. Whatever value is left in it decides the
                ' outcome in the check below. If the send failed, Valvivio_Again stays 0 and
                ' comms_error is already False.
                VerifyData(SerialNumber, DataLen, Enums.OptCodes.Verify_Data, Valvivio_Again)
            End If
        End If
        ' Valvivio_Again is read as a Boolean. Any nonzero value, including the -1 above, or an
        ' empty serial number makes the result False and clears the pending package.
        If ((Len(SerialNumber) = 0) Or (Valvivio_Again)) Then
            ' Clearing the pending package here leaves no half-finished exchange behind a failed
            ' card count.
            comms_error = False
            CancelPackage()
        End If

        Return comms_error

    End Function

    ''' <summary>
    ''' Sends an elevator floor-control package built from the serial number, MemoryAmount and the
    ''' secure-floor flag, with the literal code 154. The incoming PackageData value is replaced by
    ''' the assembled package before it is sent.
    ''' </summary>
    Friend Shared Function ElevatorFloorControl(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryAmount As Long, ByVal tmpSecureFloor As Boolean) As Boolean
        ' *************************************************************************************************
        ' *
        ' *        Function Name: ElevatorFloorControl
        ' *
        ' *        Description: Send an elevator floor control package to a control unit.
        ' *
        ' *        Passed Variables:
        ' *                         SerialNumber   - serial number of the control unit.
        ' *                         MemoryAmount   - floor memory amount
        ' *                         tmpSecureFloor - secure floor state
        ' *
        ' *        Returned Variables:
        ' *                           TRUE if the package was acknowledged.
        ' *

        PackageData = gsAssembleDataPackageElvFloorControl(154, SerialNumber, MemoryAmount, tmpSecureFloor)

        ' Same send-then-acknowledge pattern as UnlockUnit, but without calling CancelPackage
        ' first.
        If Senddata(PackageData) Then
            Return CheckAck()
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds the package from the TOGGLE_LD opcode, the serial and LDState, then returns the
    ''' acknowledgement result. LDState is only read here.
    ''' </summary>
    Friend Shared Function ToggleLD(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByRef LDState As Boolean) As Boolean
        ' *************************************************************************************************
        ' *
        ' *        Function Name: ToggleLD
        ' *
        ' *        Description: Toggle the lock down state of a control unit.
        ' *
        ' *        Passed Variables:
        ' *                         tmpsvrpackageserial - serial number of the control unit.
        ' *                         LDState             - lock down state
        ' *
        ' *        Returned Variables:
        ' *                           TRUE if the package was acknowledged.
        ' *
        tmpsvrpackage = gsAssembleDataPackageToggleLD(Enums.OptCodes.TOGGLE_LD, tmpsvrpackageserial, LDState)

        If Senddata(tmpsvrpackage) Then
            Return CheckAck()
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The package is built from the literal code 151, the serial, the memory amount and
    ''' TimeZoneState. The remaining arguments are not read by this method.
    ''' </summary>
    Friend Shared Function ToggleTZ(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As Integer, ByVal TimeZoneState As Boolean) As Boolean
        ' *************************************************************************************************
        ' *
        ' *        Function Name: ToggleTZ
        ' *
        ' *        Description: Toggle the state of a time zone.
        ' *
        ' *        Passed Variables:
        ' *                         tmpsvrpackageserial     - serial number of the control unit.
        ' *                         tmpsvrpackagememamount  - memory amount
        ' *                         TimeZoneState           - time zone state
        ' *
        ' *        Returned Variables:
        ' *                           TRUE if the package was acknowledged.
        ' *
        tmpsvrpackage = gsAssembleDataPackageToggleTZ(151, tmpsvrpackageserial, tmpsvrpackagememamount, TimeZoneState)

        ' Returns False on a failed send; otherwise the result depends entirely on CheckAck.
        If Senddata(tmpsvrpackage) Then
            Return CheckAck()
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Resets anti-passback on a unit. No password is passed to the assembler, and the outcome is
    ''' CheckAck's result after a successful send.
    ''' </summary>
    Friend Shared Function ResetAnitPass(SerialNumber As String, ByVal PackageData As String) As Boolean
        ' *************************************************************************************************
        ' *
        ' *        Function Name: ResetAnitPass
        ' *
        ' *        Description: Reset the anti passback of a control unit.
        ' *
        ' *        Passed Variables:
        ' *                         SerialNumber   - serial number of the control unit.
        ' *
        ' *        Returned Variables:
        ' *                           TRUE if the package was acknowledged.
        ' *
        PackageData = GsAssembleDataPackage(Enums.OptCodes.Reset_AnitPass, SerialNumber, Nothing)

        If Senddata(PackageData) Then
            Return CheckAck()
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Queues an arm or disarm package for a partition and logs the attempt with transaction type
    ''' 12. When DSCUserCode is -1 the panel must have Type 9, or the method returns without queuing
    ''' or logging. If the Panel row is missing, the check is skipped and the package is still
    ''' queued.
    ''' </summary>
    Friend Shared Sub ArmDisarmPartition(ArmPartition As Boolean, PartitionNumber As Integer, DSCUserCode As Long, Site_ID As Guid, Panel_ID As Guid)
        Dim SpareLocation As Long = 1
        If DSCUserCode = -1 Then 'If no user specified then verify model number
            Using cnGetPanel As DbConnection = DAL.Common.GetNewConnection(),
        cmSelectPanel As DbCommand = DAL.Common.GetNewCommand("SELECT Type " &
        "FROM Panel " &
        "WHERE ID = @Panel_ID ",
        cnGetPanel)

                cmSelectPanel.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                cnGetPanel.Open()

                Using drDataReader As DbDataReader = cmSelectPanel.ExecuteReader
                    If drDataReader.HasRows Then
                        drDataReader.Read()
                        ' Exit Sub inside the Using blocks still disposes the reader, command and
                        ' connection.
                        If drDataReader("Type") <> 9 Then Exit Sub
                    End If
                End Using

                cnGetPanel.Close()
            End Using
        End If

        If ArmPartition Then
            ' PartitionNumber, SpareLocation (always 1) and DSCUserCode fill CreatePackage's three
            ' numeric arguments. No data string is sent.
            CreatePackage(Enums.PackageType.Arm_Partition, PartitionNumber, SpareLocation, DSCUserCode, vbNullString, vbNullString, Panel_ID, Site_ID)
            ' The log text includes the partition number, for example "Partition # 3 Attempted
            ' Armed via P3" for partition 3.
            Call WriteSystemLog(Site_ID.ToString, SysTransType:=12,
                                Description:="Partition # " & PartitionNumber & " Attempted Armed via P3")
        Else
            CreatePackage(Enums.PackageType.Disarm_Partition, PartitionNumber, SpareLocation, DSCUserCode, vbNullString, vbNullString, Panel_ID, Site_ID)
            Call WriteSystemLog(Site_ID.ToString, SysTransType:=12,
                                Description:="Partition # " & PartitionNumber & " Attempted Disarmed via P3")
        End If
    End Sub

    ''' <summary>
    ''' Queues an arm or disarm package for an area, passing AreaNumber, a zero and the PIN as
    ''' CreatePackage's numeric arguments. It then logs the attempt with type 12. Unlike
    ''' ArmDisarmPartition there is no panel-type check.
    ''' </summary>
    Friend Shared Sub ArmDisarmArea(ArmArea As Boolean, AreaNumber As Integer, PIN As Long, Site_ID As Guid, Panel_ID As Guid)
        If ArmArea Then
            CreatePackage(Enums.PackageType.Arm_Area, AreaNumber, 0, PIN, vbNullString, vbNullString, Panel_ID, Site_ID)
            Call WriteSystemLog(Site_ID.ToString, SysTransType:=12,
                                Description:="Area # " & AreaNumber & " Attempted Armed via P3")
        Else
            CreatePackage(Enums.PackageType.Disarm_Area, AreaNumber, 0, PIN, vbNullString, vbNullString, Panel_ID, Site_ID)
            Call WriteSystemLog(Site_ID.ToString, SysTransType:=12,
                                Description:="Area # " & AreaNumber & " Attempted Disarmed via P3")
        End If

    End Sub

    ''' <summary>
    ''' Reads the reader-jumper bits live from a unit and returns them as binary text inside an
    ''' Object. It looks up the panel's serial and type, polls status function 1522 for types 4 and
    ''' 5 or 962 otherwise, and converts the first reply byte to binary. The result is the empty
    ''' string when the panel row is missing or the poll fails. Text of six characters or fewer is
    ''' returned unchanged.
    ''' </summary>
    Friend Shared Function GetReaderJumperSettings(unitID As Guid) As Object
        Dim tmpReaderJumpers As Object

        Dim ControlDataTab As New DataTable

        Try


            Using cmGetControlData As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 SerialNumber, Type " &
                "FROM Panel " &
                "WHERE Panel.ID  = @Panel_ID ")
                cmGetControlData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, unitID))
                Call DAL.Common.FillDataTable(cmGetControlData, ControlDataTab)
            End Using

            Dim sPreviousReply As String = String.Empty
            Dim tmpGetSerial As String = String.Empty
            Dim StatusFunc As String
            Dim tmpReaderJumpers2 As String = String.Empty
            If ControlDataTab.Rows.Count > 0 Then
                Dim Row As DataRow = ControlDataTab.Rows(0)

                If Row IsNot Nothing Then

                    ' The status function number is assigned to a String and passed to
                    ' PollPanelTypeStatus, which writes the reply into sPreviousReply.
                    If Row("Type") = 4 OrElse Row("Type") = 5 Then
                        StatusFunc = 1522        'Get Aux On/Off
                    Else
                        StatusFunc = 962     'Get Alarms
                    End If
                    If Status.PollPanelTypeStatus(Row("SerialNumber"), tmpGetSerial, StatusFunc, 2, 0, sPreviousReply) Then
                        ' Only the first character of the reply is used. Its AscB value goes
                        ' through LongToBinary to give text of 0 and 1 characters.
                        tmpReaderJumpers2 = LongToBinary(AscB(Mid(sPreviousReply, 1, 1)), True, False)
                        If Len(tmpReaderJumpers2) > 6 Then
                            ' Traced through, the two reversals for type 3 cancel out. From the
                            ' last eight characters b1..b8, the reversal gives b8..b1, the first
                            ' six are b8..b3, and reversing those gives b3..b8. That is the same
                            ' six characters the Right(…, 6) path produces.
                            If Row("Type") = 3 Then
                                Dim strBinRev As String = ""
                                tmpReaderJumpers2 = Right(tmpReaderJumpers2, 8)
                                For i As Integer = 8 To 1 Step -1
                                    strBinRev = strBinRev + Mid(tmpReaderJumpers2, i, 1)
                                Next
                                tmpReaderJumpers2 = Mid(strBinRev, 1, 6)
                                ' The buffer starts as six null characters and is overwritten one
                                ' position at a time. Position k takes character 7 - k of the
                                ' reversed text.
                                Dim strNewReaderJumpers As New String(Chr(0), 6)
                                Dim TMPint As Integer = 1
                                For Each strchar As Char In tmpReaderJumpers2
                                    Mid(strNewReaderJumpers, TMPint, 1) = Mid(tmpReaderJumpers2, (7 - TMPint), 1)
                                    TMPint += 1
                                Next
                                tmpReaderJumpers2 = strNewReaderJumpers
                            Else
                                tmpReaderJumpers2 = Right(tmpReaderJumpers2, 6)
                            End If
                        End If
                    End If
                End If
            End If

            tmpReaderJumpers = tmpReaderJumpers2
        Catch ex As Exception
            Throw ex
        Finally
            ' The DataTable is disposed on both the normal and the exception path.
            ControlDataTab.Dispose()
        End Try

        Return tmpReaderJumpers

    End Function

    ''' <summary>
    ''' Builds one string per reader (doors) or per floor (elevator), with one character per access
    ''' group holding that group's time zone. Rows arrive ordered by reader or floor number and then
    ''' group number. A string restarts at group 1 and is appended to the list only when the row for
    ''' group 511 is reached. Groups numbered 512 or above are ignored. Elevator lists are then
    ''' padded to 40 strings.
    ''' </summary>
    Friend Shared Function LoadGroup(ByVal Panel_ID As Guid, elevator As Boolean) As List(Of String)

        Dim Row As DataRow

        Dim GroupAccessList As New List(Of String)

        Dim tmpGroupAccessList = String.Empty
        Dim PanelGroupCounter As Integer
        Dim Group As Integer
        Dim sCommandText As String
        ' These two fixed GUIDs are matched against a row's TimeZone_ID. The first becomes
        ' character 255 and the second character 0. Any other time zone uses its TimeZoneNumber.
        Dim TempSTZ As New Guid("846e966e-2400-2400-2400-2400846e966e")
        Dim TempUTZ As New Guid("846e966e-0000-0000-0000-0000846e966e")

        If elevator Then
            ' The elevator query reaches the panel through ECU, Bank and BankFloors, so a floor
            ' appears once for each bank and ECU path linking it to this panel. The LEFT JOIN
            ' leaves TimeZoneNumber null when no site time zone row matches.
            sCommandText = "SELECT SiteTimeZones.TimeZoneNumber, " &
                "[Group].Name AS GName, " &
                "Bank.Name, " &
                "Panel.Type, " &
                "[Floor].Number, " &
                "[Group].Number AS GNum, " &
                "ElevatorGroupAccessLevel.* " &
                "FROM ElevatorGroupAccessLevel WITH (NOLOCK) " &
                "INNER JOIN [Floor] " &
                "ON [Floor].ID = ElevatorGroupAccessLevel.Floor_ID " &
                "INNER JOIN BankFloors WITH (NOLOCK) " &
                "ON BankFloors.Floor_ID = [Floor].ID " &
                "INNER JOIN Bank WITH (NOLOCK) " &
                "ON Bank.ID = BankFloors.Bank_ID " &
                "INNER JOIN ECU WITH (NOLOCK) " &
                "ON ECU.Bank_ID = Bank.ID " &
                "INNER JOIN Panel WITH (NOLOCK) " &
                "ON Panel.ID = ECU.Panel_ID " &
                "INNER JOIN [Group] WITH (NOLOCK) " &
                "ON [Group].ID = ElevatorGroupAccessLevel.Group_ID " &
                "LEFT JOIN SiteTimeZones WITH (NOLOCK) " &
                "ON SiteTimeZones.TimeZone_ID = ElevatorGroupAccessLevel.TimeZone_ID " &
                "WHERE Panel.ID = @Panel_ID " &
                "ORDER BY [Floor].Number, [Group].Number "
        Else
            ' The door query ties readers to the panel through DoorReaders and Door. A reader with
            ' no door link contributes no rows.
            sCommandText = "SELECT SiteTimeZones.TimeZoneNumber, " &
                "Reader.Direction, " &
                "Door.Name, " &
                "Reader.Number, " &
                "[Group].Number AS GNum, " &
                "DoorGroupAccessLevel.* " &
                "FROM DoorGroupAccessLevel WITH (NOLOCK) " &
                "INNER JOIN Reader WITH (NOLOCK) " &
                "ON Reader.ID = DoorGroupAccessLevel.Reader_ID " &
                " INNER JOIN DoorReaders WITH (NOLOCK) " &
                "ON DoorReaders.Reader_ID = Reader.ID " &
                "INNER JOIN Door WITH (NOLOCK) " &
                "ON Door.ID = DoorReaders.Door_ID " &
                "INNER JOIN [Group] WITH (NOLOCK) " &
                "ON [Group].ID = DoorGroupAccessLevel.Group_ID " &
                "LEFT JOIN SiteTimeZones WITH (NOLOCK) " &
                "ON SiteTimeZones.TimeZone_ID = DoorGroupAccessLevel.TimeZone_ID " &
                "WHERE Door.Panel_ID = @Panel_ID " &
                "ORDER BY Reader.Number, [Group].Number"
        End If

        Dim GroupAccessData As New DataTable
        Try
            Using cmGetGroupData As DbCommand = DAL.Common.GetNewCommand(sCommandText)
                cmGetGroupData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                Call DAL.Common.FillDataTable(cmGetGroupData, GroupAccessData)
            End Using


            ' The max size of group memory incoming is 40 * 511 *2
            PanelGroupCounter = 0

            ' Row is the DataRow declared at the top of the method, reused as the loop variable.
            For Each Row In GroupAccessData.Rows
                '
                ' Brand new group
                '
                If Row("GNum") = 1 Then tmpGroupAccessList = String.Empty
                '
                ' Less tahn 512 group per site
                '
                If Row("GNum") < 512 Then

                    If elevator Then
                        ' Add elevator time zones.

                        '
                        ' Secure floor always open.
                        '
                        If Equals(Row("TimeZone_ID"), TempSTZ) Then
                            ' Equals(Object, Object) compares the boxed Guid from the row by
                            ' value, so a stored TimeZone_ID equal to TempSTZ matches.
                            tmpGroupAccessList = tmpGroupAccessList & ChrW(255)
                        ElseIf Equals(Row("TimeZone_ID"), TempUTZ) Then
                            tmpGroupAccessList = tmpGroupAccessList & ChrW(0)

                        Else
                            ' Here the time zone number becomes the character code; time zone 7
                            ' adds ChrW(7).
                            tmpGroupAccessList = tmpGroupAccessList & ChrW(Row("TimeZoneNumber"))

                        End If

                        '
                        ' Max group for a normal panel has been reached.
                        ' Set to the last zone. Move to next panel.
                        '
                        If Row("GNum") = 511 Then
                            ' A complete entry holds one character for each group 1 to 511, so it
                            ' is 511 characters long when every group has a row. For example, a
                            ' reader with rows for groups 1 through 511 adds one 511-character
                            ' string here.
                            GroupAccessList.Add(tmpGroupAccessList)
                            PanelGroupCounter += 1
                        End If
                    Else

                        ' Add door time zones.

                        If Equals(Row("TimeZone_ID"), TempSTZ) Then

                            ' Add secure all the time time zone.
                            tmpGroupAccessList = tmpGroupAccessList & ChrW(255)

                        ElseIf Equals(Row("TimeZone_ID"), TempUTZ) Then

                            ' Add unsecure all the time time zone.
                            tmpGroupAccessList = tmpGroupAccessList & ChrW(0)

                        Else

                            ' Add group time zone.
                            tmpGroupAccessList = tmpGroupAccessList & ChrW(Row("TimeZoneNumber"))

                        End If

                        '
                        ' Max group for a normal panel has been reached.
                        ' Set to the last zone. Move to next panel.
                        '
                        If Row("GNum") = 511 Then
                            ' Same completion rule as the elevator branch: only group 511 closes
                            ' an entry and adds it to the list.
                            GroupAccessList.Add(tmpGroupAccessList)
                            PanelGroupCounter += 1
                        End If
                    End If

                End If

            Next
        Catch ex As Exception
            ' The Finally below disposes the table whether the loop completes or throws.
            Throw ex
        Finally
            GroupAccessData.Dispose()
        End Try

        ' Fill the unused groups.
        If elevator AndAlso GroupAccessList.Count < 40 Then
            For Group = GroupAccessList.Count To 39
                tmpGroupAccessList = New String(Chr(0), 511)
                GroupAccessList.Add(tmpGroupAccessList)
            Next
        End If

        Return GroupAccessList

    End Function

    ''' <summary>
    ''' Queues a panel time set at location 32865 with no data. This is the same memory location
    ''' MidNightSync passes to InsertServerPackage.
    ''' </summary>
    Friend Shared Sub SetUploadACUTimeSync(ByVal Site_ID As Guid, ByVal Panel_ID As Guid)
        CreatePackage(Enums.PackageType.SETPANEL_TIME, 32865, 0, 0, String.Empty, String.Empty, Panel_ID, Site_ID)
    End Sub

    ''' <summary>
    ''' PackageData comes in as the clock data, is passed to the sync-clock assembler, and is then
    ''' replaced by the assembled package before sending.
    ''' </summary>
    Friend Shared Function CallNewSyncClock(ByVal SerialNumber As String, ByVal PackageData As String) As Boolean
        ' *************************************************************************************************
        ' *
        ' *        Function Name: CallNewSyncClock
        ' *
        ' *        Description: Synchronise the clock of a control unit.
        ' *
        ' *        Passed Variables:
        ' *                         SerialNumber   - serial number of the control unit.
        ' *                         PackageData    - clock data
        ' *
        ' *        Returned Variables:
        ' *                           TRUE if the package was acknowledged.
        ' *
        PackageData = gsAssembleDataPackageSyncClock(Enums.OptCodes.SYNC_CLOCK, SerialNumber, PackageData)

        If Senddata(PackageData) Then
            Return CheckAck()
        Else
            Return False
        End If
    End Function

    Friend Shared Sub SetUploadTZandGroups(ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ByVal ACUType As Integer)

        ' Door ACU types 0, 1, 2, 3 and 10 queue the door time-zone block. Elevator types 4 and 5
        ' queue the elevator block. Both then queue a group update. Any other type queues nothing.
        Select Case ACUType
            Case 0, 1, 2, 3, 10
                ' Addresses the front of the time zone memory.
                CreatePackage(Enums.PackageType.SETPANEL_TZALL, 0, 2, 0, vbNullString, vbNullString, Panel_ID, Site_ID)

                ' Addresses the central time zone.
                CreatePackage(Enums.PackageType.SETPANEL_GROUPUPDATE, 0, 3, 0, vbNullString, vbNullString, Panel_ID, Site_ID)

            Case 4 To 5
                ' Addresses the front of the time zone memory.

                CreatePackage(Enums.PackageType.SETPANEL_ELVTZALL, 0, 2, 0, vbNullString, vbNullString, Panel_ID, Site_ID)

                ' Addresses the central time zone.
                CreatePackage(Enums.PackageType.SETPANEL_GROUPUPDATE, 0, 3, 0, vbNullString, vbNullString, Panel_ID, Site_ID)
        End Select
    End Sub

    ''' <summary>
    ''' Uploads door and reader configuration for door ACU types 0, 1, 2, 3 and 10; elevator types
    ''' and any other type return at once. It runs five stages in order, each reading rows and
    ''' queuing fixed-length strings: door names and timers, reader info with the RTE mask and door
    ''' mapping, reader modes with Present3 groups and time zones, anti-passback settings, and door
    ''' alarm auxiliary outputs. Values are written one character per byte, with string positions
    ''' taken from door or reader numbers.
    ''' </summary>
    Friend Shared Sub SetUploadReaders(ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ByVal ACUType As Integer)

        Dim svrPackage As String = Nothing
        Dim I As Integer
        Dim NwdSql As String
        Dim svrTempString As String
        Dim NumberTz As Integer
        Dim AuxTz As String
        Dim Andoor As Integer
        Dim Datastringmask As String
        Dim tmpTimeString As String

        'Send the Reader stuff

        Select Case ACUType
            Case 4 To 5
                Exit Sub
            Case 0, 1, 2, 3, 10
                ' Send the Door Stuff
                ' Door name
                Dim TempHeldOpen As String = New String("0", 8)
                Dim TempAccessibility As String = New String("0", 8)
                Dim TempOperationMode As String = Nothing
                Dim TempAccessibilitySt As String = Nothing
                Dim TempAccessibilityOf As String = Nothing
                Dim TempAccessibilityHeld As String = Nothing
                Dim DoorData As New DataTable
                Try
                    Using cmGetDoors As DbCommand = DAL.Common.GetNewCommand("SELECT * FROM Door WHERE Panel_ID = @Panel_ID ORDER BY Number")
                        cmGetDoors.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetDoors, DoorData)
                    End Using

                    NumberTz = 0
                    For Each DRow As DataRow In DoorData.Rows
                        ' Leading asterisks are stripped from the door name and a carriage return
                        ' is added. PadBlank is then applied with 15. The names are joined in
                        ' door-number order.
                        svrTempString = svrTempString & PadBlank(15, DRow("Name").TrimStart("*") & vbCr)

                        If Not IsDBNull(DRow("RelayUnlockTime")) Then
                            ' Format to "000" and back through ChrW leaves the same number, so
                            ' RelayUnlockTime 5 is sent as ChrW(5). A null value uses 5 as well.
                            TempAccessibilitySt = TempAccessibilitySt & ChrW(Format(DRow("RelayUnlockTime"), "000"))
                        Else
                            TempAccessibilitySt = TempAccessibilitySt & ChrW("005")
                        End If

                        If Not IsDBNull(DRow("DoorHeldOpenTime")) Then
                            ' The hex text of the held-open time is brought to four characters.
                            ' Characters 3–4 feed TempHeldOpen and characters 1–2 feed
                            ' TempAccessibility, each converted back from hex to one character.
                            ' For example, 300 gives Hex "12C".
                            Dim Local As String = ZPad(Hex(DRow("DoorHeldOpenTime")), 4)
                            ' A Mid statement never extends the target, so the Integer.MaxValue
                            ' length still replaces just the one character at the door's number.
                            Mid(TempHeldOpen, DRow("Number"), Integer.MaxValue) = ChrW(Convert.ToInt32(HexToDecimal(ZPad(Mid(Local, 3, 2), 3))))
                            Mid(TempAccessibility, DRow("Number"), Integer.MaxValue) = ChrW(Convert.ToInt32(HexToDecimal(ZPad(Mid(Local, 1, 2), 3))))
                        Else
                            TempHeldOpen = TempHeldOpen & ChrW("025")
                            TempAccessibility = TempAccessibility & ChrW("000")
                        End If

                        ' Operation Mode
                        If Not IsDBNull(DRow("OperationMode")) Then
                            ' OperationMode is mapped to a single byte: 0→0, 1→1, 2→128, 3→2, 4→3,
                            ' 5→4. Any other non-null value appends nothing, which leaves the
                            ' string one character shorter than the door count.
                            If DRow("OperationMode") = 0 Then
                                TempOperationMode = TempOperationMode & ChrW("000") '"00000000"
                            ElseIf DRow("OperationMode") = 1 Then
                                TempOperationMode = TempOperationMode & ChrW("001") '"00000001"
                            ElseIf DRow("OperationMode") = 2 Then
                                TempOperationMode = TempOperationMode & ChrW("128") '"10000000"
                            ElseIf DRow("OperationMode") = 3 Then
                                TempOperationMode = TempOperationMode & ChrW("002") '"00000010"
                            ElseIf DRow("OperationMode") = 4 Then
                                TempOperationMode = TempOperationMode & ChrW("003") '"00000011"
                            ElseIf DRow("OperationMode") = 5 Then
                                TempOperationMode = TempOperationMode & ChrW("004") '"00000100"
                            End If
                        Else
                            TempOperationMode = TempOperationMode & ChrW("000")
                        End If

                        ' Accessibilty
                        If Not IsDBNull(DRow("AccessibilityRelayUnlockTime")) Then
                            ' The accessibility unlock time is sent as its own number, with 10
                            ' used when it is null.
                            TempAccessibilityOf = TempAccessibilityOf & ChrW(Format(DRow("AccessibilityRelayUnlockTime"), "000"))
                        Else
                            TempAccessibilityOf = TempAccessibilityOf & ChrW("010")
                        End If

                        If Not IsDBNull(DRow("AccessibilityDoorHeldOpenTime")) Then
                            ' The accessibility held-open time is sent as its own number, with 25
                            ' used when it is null.
                            TempAccessibilityHeld = TempAccessibilityHeld & ChrW(Format(DRow("AccessibilityDoorHeldOpenTime"), "000"))
                        Else
                            TempAccessibilityHeld = TempAccessibilityHeld & ChrW("025")
                        End If

                        NumberTz = NumberTz + 1
                    Next

                    ' LETS SEND THE NAMES.

                    ' first send the long descr. If possible

                    CreatePackage(Enums.PackageType.SETPANEL_DOORNAMES, 2560, 0, Len(svrTempString), svrPackage, svrTempString, Panel_ID, Site_ID)

                    ' Open unlock time z1 ( Used for the backward compatibilty )
                    CreatePackage(Enums.PackageType.SETPANEL_DOORTIMER1, 785, 0, 8, svrPackage, TempAccessibilitySt, Panel_ID, Site_ID)

                    ' DoorOpenHeldtimes
                    CreatePackage(Enums.PackageType.SETPANEL_DOORTIMER2, 1025, 0, 16, svrPackage, (TempHeldOpen & TempAccessibility), Panel_ID, Site_ID)

                    ' Operation Mode of the Door
                    CreatePackage(Enums.PackageType.SETPANEL_DOORTIMER3, 1041, 0, 8, svrPackage, TempOperationMode, Panel_ID, Site_ID)

                    ' Accessibilty

                    CreatePackage(Enums.PackageType.SETPANEL_DOORTIMER4, 1760, 0, 8, svrPackage, TempAccessibilityOf, Panel_ID, Site_ID)
                    ' The two accessibility strings are queued as separate 8-byte blocks at 1760
                    ' and 1768.
                    CreatePackage(Enums.PackageType.SETPANEL_DOORTIMER5, 1768, 0, 8, svrPackage, TempAccessibilityHeld, Panel_ID, Site_ID)

                    ' Ok now the AUX SWITCHING.

                    svrTempString = Nothing
                    ' AuxTz starts as eight characters with codes 65 to 72 (64 Or the position).
                    ' The reader stage later overwrites the position of each reader it finds.
                    AuxTz = Nothing
                    For I = 1 To 8
                        AuxTz = AuxTz & ChrW(64 Or I)
                    Next
                Catch ex As Exception
                    Throw ex
                Finally
                    DoorData.Dispose()
                End Try
            ' Only the door types above reach the reader stages below.
            Case Else
                Exit Sub
        End Select

        ' First Part of the packet.

        NwdSql = "SELECT Reader.*, Door.Number AS DNum " &
            " FROM Reader" &
            " INNER JOIN Panel" &
            " ON Panel.ID = Reader.Panel_ID" &
            " INNER JOIN DoorReaders" &
            " ON DoorReaders.reader_ID = Reader.ID" &
            " INNER JOIN Door" &
            " ON Door.ID = DoorReaders.Door_ID" &
            " WHERE Reader.Panel_ID = @Panel_ID" &
            " ORDER BY Reader.Number "

        Dim ReaderData As New DataTable
        Try
            Using cmGetReaders As DbCommand = DAL.Common.GetNewCommand(NwdSql)
                cmGetReaders.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                Call DAL.Common.FillDataTable(cmGetReaders, ReaderData)
            End Using

            NumberTz = 0
            Datastringmask = New String("0", 8)
            ' Datastringmask starts as eight "0" characters, and reader n writes to character 9 -
            ' n. For example, RTE on readers 1 and 3 gives "00000101".
            For Each Row As DataRow In ReaderData.Rows

                ' The door number is the low part of the byte. Antipassback adds 128 and Direction
                ' "0" adds 64. For example, door 3 with antipassback and direction 0 gives 3 Or
                ' 128 Or 64 = 195.
                Andoor = Row("DNum")
                If Not IsDBNull(Row("Antipassback")) AndAlso Row("Antipassback") Then Andoor = Andoor Or 128 ' SW7
                If Row("Direction") = "0" Then Andoor = Andoor Or 64

                ' The byte is stored at the reader's number, replacing that position's default
                ' from AuxTz.
                Mid(AuxTz, Row("Number"), 1) = ChrW(Andoor)

                If Row("RTE") = "1" Then
                    Select Case Row("Number")
                        Case 1
                            Mid(Datastringmask, 8, 1) = "1"
                        Case 2 'the readers
                            Mid(Datastringmask, 7, 1) = "1"
                        Case 3
                            Mid(Datastringmask, 6, 1) = "1"
                        Case 4
                            Mid(Datastringmask, 5, 1) = "1"
                        Case 5
                            Mid(Datastringmask, 4, 1) = "1"
                        Case 6
                            Mid(Datastringmask, 3, 1) = "1"
                        Case 7
                            Mid(Datastringmask, 2, 1) = "1"
                        Case 8
                            Mid(Datastringmask, 1, 1) = "1"
                    End Select
                End If

                NumberTz = NumberTz + 1
            Next

            Select Case ACUType
                Case 3
                    For I = NumberTz To 2
                        svrTempString = svrTempString & PadBlank(15, vbCr)
                    Next
                Case 2
                    For I = NumberTz To 2
                        svrTempString = svrTempString & PadBlank(15, vbCr)
                    Next
                Case 1 ' six readers of the 12 readers
                    For I = NumberTz To 4
                        svrTempString = svrTempString & PadBlank(15, vbCr)
                    Next
                Case 0, 10
                    For I = NumberTz To 8
                        svrTempString = svrTempString & PadBlank(15, vbCr)
                    Next
            End Select
            CreatePackage(Enums.PackageType.SETPANEL_READERNAMES, 7104, 0, Len(svrTempString), svrPackage, svrTempString, Panel_ID, Site_ID)
            ' The RTE mask is converted by calcbin2den into a single character queued at 2545.
            CreatePackage(Enums.PackageType.SETPANEL_READERNAMES, 2545, 0, Len(svrTempString), svrPackage, ChrW(calcbin2den(Datastringmask)), Panel_ID, Site_ID)
            svrTempString = AuxTz
            ' AuxTz holds one byte per reader position and is queued as an 8-byte block at 929.
            CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 929, 0, 8, svrPackage, svrTempString, Panel_ID, Site_ID)
        Catch ex As Exception
            Throw ex
        Finally
            ReaderData.Dispose()
        End Try

        ' Part of the packet.
        ' Mode of Operation and Timezones allocation

        NwdSql = "SELECT Reader.ID, Reader.Number, Present3.Mode" &
            " FROM Reader" &
            " INNER JOIN Panel" &
            " ON Panel.ID = Reader.Panel_ID" &
            " INNER JOIN Present3" &
            " ON Present3.ID = Reader.Present3_ID" &
            " WHERE Reader.Panel_ID = @Panel_ID" &
            " ORDER BY Reader.Number "
        ' ConUpdate is eight "0" text characters, a binary string for calcbin2den. Indicatorsdata,
        ' TimeZones and UserDta are filled with null characters, because ChrW("0") converts the
        ' text to the number 0.
        Dim ConUpdate As String = New String("0", 8)
        Dim Indicatorsdata = New String(ChrW("0"), 8)
        Dim TimeZones As New String(ChrW("0"), 32)
        Dim UserDta = New String(ChrW("0"), 32)
        Dim isReaderData As Boolean = False

        Dim ReaderData2 As New DataTable
        Dim ReaderPresentData As New DataTable
        Dim ReaderTZData As New DataTable
        Try
            Using cmGetReaders As DbCommand = DAL.Common.GetNewCommand(NwdSql)
                cmGetReaders.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                Call DAL.Common.FillDataTable(cmGetReaders, ReaderData2)
            End Using


            For Each Row As DataRow In ReaderData2.Rows

                ' Mode 0 writes "0" and any other mode writes "1" at position 9 - n. Reader 1
                ' therefore lands on position 8, the same place the general formula gives.
                If Row("Mode") = 0 Then
                    If Row("Number") = 1 Then
                        Mid(ConUpdate, 8, 1) = "0"
                    Else
                        Mid(ConUpdate, (9 - Row("Number")), 1) = "0"
                    End If
                Else
                    If Row("Number") = 1 Then
                        Mid(ConUpdate, 8, 1) = "1"
                    Else
                        Mid(ConUpdate, (9 - Row("Number")), 1) = "1"
                    End If
                End If
                isReaderData = True
                If Not IsDBNull(Row("Mode")) Then
                    ' Indicator codes are mapped as Mode 1→0, 2→2, 3→1, 4→3, 5→4. Any other mode
                    ' leaves the reader's character at 0.
                    Select Case Row("Mode")
                        Case 1
                            Mid(Indicatorsdata, Row("Number"), 1) = ChrW("0")
                        Case 2
                            Mid(Indicatorsdata, Row("Number"), 1) = ChrW("2")
                        Case 3
                            Mid(Indicatorsdata, Row("Number"), 1) = ChrW("1")
                        Case 4
                            Mid(Indicatorsdata, Row("Number"), 1) = ChrW("3")
                        Case 5
                            Mid(Indicatorsdata, Row("Number"), 1) = ChrW("4")

                    End Select
                End If

                ReaderPresentData = New DataTable
                Using cmGetPresentData As DbCommand = DAL.Common.GetNewCommand("SELECT Present3Groups.Type, [Group].Number FROM Present3 INNER JOIN Reader ON Present3.ID = Reader.Present3_ID INNER JOIN Present3Groups On Present3.ID = Present3Groups.Present3_ID INNER JOIN [Group] ON [Group].ID = Present3Groups.Group_ID WHERE Reader.ID = @Reader_ID AND Reader.Panel_ID = @Panel_ID ")
                    cmGetPresentData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                    cmGetPresentData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Reader_ID", DAL.DbDataType.UniqueIdentifier, 16, Row("ID")))
                    Call DAL.Common.FillDataTable(cmGetPresentData, ReaderPresentData)
                End Using

                ' Each reader starts from zero: a Dim in a loop without a value keeps the last pass's.
                Dim PrgmValue As Integer = 0
                Dim PrgmValue1 As Integer = 0
                Dim PrgmValue2 As Integer = 0
                Dim PrgmValue3 As Integer = 0
                ' For each group type, the smallest number ends in the first slot and one other
                ' number in the second. For example, type 0 groups 5, 3, 9 give PrgmValue 3 and
                ' PrgmValue1 9, since each later number replaces the second slot unless it is
                ' smaller.
                For Each Row2 As DataRow In ReaderPresentData.Rows
                    Select Case Row2("Type")
                        Case 0
                            If PrgmValue = 0 Then
                                PrgmValue = Row2("Number")
                            Else
                                If PrgmValue > Row2("Number") Then
                                    PrgmValue1 = PrgmValue
                                    PrgmValue = Row2("Number")
                                Else
                                    PrgmValue1 = Row2("Number")
                                End If

                            End If
                        Case 1
                            If PrgmValue2 = 0 Then
                                PrgmValue2 = Row2("Number")
                            Else
                                If PrgmValue2 > Row2("Number") Then
                                    PrgmValue3 = PrgmValue2
                                    PrgmValue2 = Row2("Number")
                                Else
                                    PrgmValue3 = Row2("Number")
                                End If
                            End If
                    End Select
                Next

                ' Reader n owns characters 4n-3 to 4n of TimeZones. The first two hold the type 0
                ' pair and the last two the type 1 pair, for example characters 5 to 8 for reader
                ' 2. A pair is written only when both of its numbers are non-zero.
                If PrgmValue <> 0 And PrgmValue1 <> 0 Then
                    Mid(TimeZones, (((Row("Number") * 4) - 4) + 1), 1) = ChrW(Format(PrgmValue, "000"))
                    Mid(TimeZones, (((Row("Number") * 4) - 4) + 2), 1) = ChrW(Format(PrgmValue1, "000"))
                End If

                If PrgmValue2 <> 0 And PrgmValue3 <> 0 Then
                    Mid(TimeZones, (((Row("Number") * 4) - 4) + 3), 1) = ChrW(Format(PrgmValue2, "000"))
                    Mid(TimeZones, (((Row("Number") * 4) - 4) + 4), 1) = ChrW(Format(PrgmValue3, "000"))
                End If

                ReaderTZData = New DataTable
                Using cmGetTZData As DbCommand = DAL.Common.GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber " &
                                                                          "FROM SiteTimeZones " &
                                                                          "INNER JOIN Present3TimeZones " &
                                                                          "ON Present3TimeZones.TimeZone_ID = SiteTimeZones.TimeZone_ID " &
                                                                          "INNER JOIN Reader " &
                                                                          "ON Reader.Present3_ID = Present3TimeZones.Present3_ID " &
                                                                          "WHERE Reader.ID = @Reader_ID " &
                                                                          "AND Reader.Panel_ID = @Panel_ID ")
                    cmGetTZData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                    cmGetTZData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Reader_ID", DAL.DbDataType.UniqueIdentifier, 16, Row("ID")))
                    Call DAL.Common.FillDataTable(cmGetTZData, ReaderTZData)
                End Using

                ' The reader's Present3 time zones fill its block from position 4n-3 onward in row
                ' order, one character per time zone number.
                Dim TZPos As Integer = 1
                For Each Row3 As Object In ReaderTZData.Rows
                    Mid(UserDta, (((Row("Number") * 4) - 4) + TZPos), 1) = ChrW(Format(Row3("TimeZoneNumber"), "000"))
                    TZPos += 1
                Next
            Next
            ' With reader rows, the mode mask goes to 1077, indicators to 1079, and the two
            ' 32-byte time-zone blocks to 848 and 880. Without any rows, the mask is all "0" text,
            ' 1079 gets a single null character, and both 32-byte blocks are nulls.
            If isReaderData Then

                svrTempString = ChrW(calcbin2den(ConUpdate))
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 1077, 0, 1, svrPackage, svrTempString, Panel_ID, Site_ID)
                svrTempString = Indicatorsdata
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 1079, 0, 8, svrPackage, svrTempString, Panel_ID, Site_ID)

                svrTempString = TimeZones
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 848, 2, 32, svrPackage, svrTempString, Panel_ID, Site_ID)

                svrTempString = UserDta
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 880, 2, 32, svrPackage, svrTempString, Panel_ID, Site_ID)
            Else
                svrTempString = ChrW(calcbin2den(ConUpdate))
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 1077, 0, 1, svrPackage, svrTempString, Panel_ID, Site_ID)
                svrTempString = ChrW("0")
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 1079, 0, 8, svrPackage, svrTempString, Panel_ID, Site_ID)

                svrTempString = New String(ChrW("000"), 32)
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 848, 2, 32, svrPackage, svrTempString, Panel_ID, Site_ID)

                svrTempString = New String(ChrW("000"), 32)
                CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 880, 2, 32, svrPackage, svrTempString, Panel_ID, Site_ID)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ReaderData2.Dispose()
            ReaderPresentData.Dispose()
            ReaderTZData.Dispose()
        End Try

        'Send the ANTIPASS DATA

        NwdSql = "SELECT AntiPassback.ID, " &
            "AntiPassback.AntiPassbackMode, " &
            "AntiPassback.AntiPassbackTimedMinutes" &
            " FROM AntiPassback" &
            " INNER JOIN ACU" &
            " ON ACU.AntiPassback_ID = AntiPassback.ID" &
            " WHERE ACU.Panel_ID  = @Panel_ID "

        Dim APBTime As String
        Dim PanelAntiPassData As New DataTable
        Dim AntiPass1TableGroup As New DataTable
        Try
            Using cmGetAPBData As DbCommand = DAL.Common.GetNewCommand(NwdSql)
                cmGetAPBData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                Call DAL.Common.FillDataTable(cmGetAPBData, PanelAntiPassData)
            End Using


            ' These defaults are sent when the panel has no anti-passback row: mode 0, time 0 and
            ' two null group characters.
            svrTempString = ChrW("0")
            tmpTimeString = ChrW("0")
            APBTime = ChrW("0") & ChrW("0")
            If PanelAntiPassData.Rows.Count > 0 Then
                Dim Row As DataRow = PanelAntiPassData.Rows(0)
                If Row IsNot Nothing Then
                    ' Modes map to one byte: 1→0, 2→32, 3→128, 4→64, anything else 0. Only mode 4
                    ' carries a time, which is the timed minutes or 1 when that column is null.
                    Select Case Row("AntiPassbackMode")
                        Case 1
                            svrTempString = ChrW("0")
                            tmpTimeString = ChrW("0")

                        Case 2
                            svrTempString = ChrW("32")
                            tmpTimeString = ChrW("0")

                        Case 3
                            svrTempString = ChrW("128")
                            tmpTimeString = ChrW("0")

                        Case 4
                            svrTempString = ChrW("64")
                            If Not IsDBNull(Row("AntiPassbackTimedMinutes")) Then
                                tmpTimeString = ChrW(Row("AntiPassbackTimedMinutes"))
                            Else
                                tmpTimeString = ChrW("1")
                            End If
                        Case Else
                            svrTempString = ChrW("0")
                            tmpTimeString = ChrW("0")
                    End Select

                    Using cmGetGroupsFromAPBGroups As DbCommand = DAL.Common.GetNewCommand("SELECT [Group].Number FROM [Group] INNER JOIN AntiPassbackGroups ON AntiPassbackGroups.Group_ID = [Group].ID WHERE AntiPassbackGroups.AntiPassback_ID = @AntiPassback_ID ORDER BY [Group].Number ")
                        cmGetGroupsFromAPBGroups.Parameters.Add(DAL.Common.CreateParameterWithValue("AntiPassback_ID", DAL.DbDataType.UniqueIdentifier, 16, Row("ID")))
                        Call DAL.Common.FillDataTable(cmGetGroupsFromAPBGroups, AntiPass1TableGroup)
                    End Using

                    Dim gr1 As Integer = 0
                    Dim gr2 As Integer = 0
                    ' Same two-slot selection as for the Present3 groups: gr1 holds the smallest
                    ' group number and gr2 one other. For example, groups 7 then 2 give gr1 2 and
                    ' gr2 7.
                    For Each rowData2 As DataRow In AntiPass1TableGroup.Rows

                        If gr1 = 0 Then
                            gr1 = rowData2("Number")
                        Else
                            If gr1 > rowData2("Number") Then
                                gr2 = gr1
                                gr1 = rowData2("Number")
                            Else
                                gr2 = rowData2("Number")
                            End If
                        End If
                    Next

                    If gr1 <> 0 Then
                        Mid(APBTime, 1, 1) = ChrW(gr1)
                    End If

                    If gr2 <> 0 Then
                        Mid(APBTime, 2, 1) = ChrW(gr2)
                    End If
                End If
            End If

            ' The mode byte goes to 400, the timed minutes to 366, and the two group numbers as a
            ' 2-byte block to 2315.
            CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 400, 0, 1, svrPackage, svrTempString, Panel_ID, Site_ID)
            CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 366, 0, 1, svrPackage, tmpTimeString, Panel_ID, Site_ID)
            CreatePackage(Enums.PackageType.SETPANEL_READERINFO, 2315, 0, 2, svrPackage, APBTime, Panel_ID, Site_ID)
        Catch ex As Exception
            Throw ex
        Finally
            PanelAntiPassData.Dispose()
            AntiPass1TableGroup.Dispose()
        End Try

        ' Aux Strike when forced and door held.
        svrTempString = New String(Chr(0), 16) '  AS REQUESTED FROM THE SC.

        ' Each subquery returns the number of the auxiliary output referenced by the door, or null
        ' when the door has none.
        NwdSql = "SELECT Door.Number, " &
            "(SELECT Number FROM AuxiliaryOutput WHERE ID = Door.DoorHeldOpenOutput_ID) AS AuxHeld, " &
            "(SELECT Number FROM AuxiliaryOutput WHERE ID = Door.ForcedEntryOutput_ID) AS AuxForced " &
            "FROM Door WITH (NOLOCK) " &
            "WHERE Door.Panel_ID = @Panel_ID "

        Dim AuxData As New DataTable
        Try
            Using cmGetAuxData As DbCommand = DAL.Common.GetNewCommand(NwdSql)
                cmGetAuxData.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                Call DAL.Common.FillDataTable(cmGetAuxData, AuxData)
            End Using

            For Each Row As DataRow In AuxData.Rows
                'Done in two different steps because the expectation was AuxForced would always be there.
                'When AuxForced was sent, if AuxHeld was not there.
                'If only aux Held was passed. This was accidentally carryed over when they removed AuxForced
                If Not IsDBNull(Row("AuxForced")) Then
                    ' Door n puts its forced-entry output at character n and its held-open output
                    ' at character n + 8. For example, door 2 with forced aux 5 and held aux 6
                    ' sets characters 2 and 10 to ChrW(5) and ChrW(6).
                    Mid(svrTempString, Row("Number"), 1) = ChrW(Row("AuxForced"))
                End If
                If Not IsDBNull(Row("AuxHeld")) Then
                    Mid(svrTempString, (Row("Number") + 8), 1) = ChrW(Row("AuxHeld"))
                End If
            Next

            ' Doors with neither output keep null characters in their positions of this 16-byte
            ' block.
            CreatePackage(Enums.PackageType.SETPANEL_AUXOUTPUTDOORALARMS, 1136, 0, 16, svrPackage, svrTempString, Panel_ID, Site_ID)
        Catch ex As Exception
            Throw ex
        Finally
            AuxData.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Uploads time-zone allocations chosen by ACU type. Elevator types 4 and 5 send floor
    ''' allocations, a fixed byte and reader on/off settings. Door types 0 to 3 and 10 send door
    ''' allocations with a shunt mask and reader on/off settings. Type 10 stops there, and types 0
    ''' to 3 go on to inputs and outputs, with only types 0 and 1 continuing to the two IOCB blocks.
    ''' Every allocation uses one rule: a time zone number becomes its character, and a null number
    ''' becomes 0 or 255 for the two fixed GUIDs and otherwise stays null.
    ''' </summary>
    Friend Shared Sub AssignTimeZones(Site_ID As Guid, Panel_ID As Guid, ACUType As Integer)
        Dim tmpTimeString As String = Nothing
        Dim tmpTimeZoneCopy As String = Nothing
        Dim tmpIndZoneState As String = Nothing
        Select Case ACUType
            Case 4 To 5
                Dim TimeZoneData As DataTable

                Dim nwdSQL As String = "SELECT Floor.Number, " &
                    "Floor.TimeZone_ID, " &
                    "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Floor.TimeZone_ID) AS TimeZone_Number " &
                    " FROM ECU " &
                    "INNER JOIN BankFloors" &
                    " ON BankFloors.Bank_ID = ECU.Bank_ID" &
                    " INNER JOIN Floor" &
                    " ON Floor.ID = BankFloors.Floor_ID" &
                    " WHERE ECU.Panel_ID = @Panel_ID" &
                    " ORDER BY Floor.Number "
                TimeZoneData = New DataTable
                Try

                    Using cmGetTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetTZ, TimeZoneData)
                    End Using

                    ' The floor buffer is 64 null characters, because ChrW("000") is character 0.
                    ' Floor n writes position n.
                    tmpTimeZoneCopy = New String(ChrW("000"), 64)
                    For Each Row As DataRow In TimeZoneData.Rows
                        ' The subquery gives a null TimeZone_Number when the floor's time zone has
                        ' no SiteTimeZones row. Only then are the two fixed GUIDs checked.
                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If

                    Next

                    'SELECT first byte of Floor time zones allocations
                    CreatePackage(Enums.PackageType.SETPANEL_ELVTZFLOORS, 924, 0, 40, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)

                    ' SELECT SECQ byte of Primary time zone
                    tmpTimeZoneCopy = ChrW(255)
                    ' The single byte 255 is queued at 191.
                    CreatePackage(Enums.PackageType.SETPANEL_ELVTZFLOORS, 191, 0, 1, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData.Dispose()
                End Try

                ' On / Off Time Zones
                nwdSQL = "SELECT Reader.Number, " &
                    "Reader.TimeZone_ID, " &
                    "Reader.TimeZoneOnMode, " &
                    "Reader.TimeZoneOffMode, " &
                    "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Reader.TimeZone_ID) AS TimeZone_Number " &
                    " FROM Reader" &
                    " WHERE Reader.Panel_ID = @Panel_ID" &
                    " ORDER BY Reader.Number "

                Dim TempOnOffTZ As String
                TimeZoneData = New DataTable
                Try
                    Using cmGetOnOffTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetOnOffTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetOnOffTZ, TimeZoneData)
                    End Using

                    ' Each reader writes its time zone at position n of this 8-character buffer.
                    ' Its on mode goes to position n and its off mode to n + 8 of the 16-character
                    ' buffer.
                    tmpTimeZoneCopy = New String(Chr(0), 8)
                    TempOnOffTZ = New String(Chr(0), 16) ' Holds the On/Off time zone data

                    For Each Row As DataRow In TimeZoneData.Rows
                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If

                        ' Setting the proper on mode for the time zone
                        Mid(TempOnOffTZ, (Row("Number")), 1) = ChrW(Row("TimeZoneOnMode") + 1)
                        ' Setting the proper off mode for the time zone
                        Mid(TempOnOffTZ, (Row("Number") + 8), 1) = ChrW(Row("TimeZoneOffMode") + 1)
                    Next

                    'SELECT first byte of the reader time zone allocations
                    CreatePackage(Enums.PackageType.SETPANEL_TZREADERS, 4656, 0, 8, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)

                    ' SELECT first byte of the reader on / off time zone allocations
                    CreatePackage(Enums.PackageType.SETPANEL_TZREADERS, 4608, 0, 16, tmpTimeString, TempOnOffTZ, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData.Dispose()
                End Try
            Case 0 To 3, 10
                ' SELECT first byte of BLOCK time zone.
                Dim DLBlkTimeZones As String = New String("0", 8)

                ' SELECT first byte of Door time zone allocations
                Dim nwdSQL As String = "SELECT Door.Number, " &
                    "Door.TimeZone_ID, " &
                    "Door.ShuntOnly, " &
                    "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Door.TimeZone_ID) AS TimeZone_Number " &
                    " FROM Door" &
                    " WHERE Door.Panel_ID = @Panel_ID" &
                    " ORDER BY Door.Number "

                Dim TimeZoneData As New DataTable
                Try
                    Using cmGetTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetTZ, TimeZoneData)
                    End Using

                    ' The door buffer is 9 null characters. The shunt mask starts as eight "0"
                    ' text characters.
                    tmpTimeZoneCopy = New String(Chr(0), 9)
                    DLBlkTimeZones = New String("0", 8)

                    For Each Row As DataRow In TimeZoneData.Rows
                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If
                        ' Both branches write position 9 - n (for n ≥ 5, 8 - n + 1 is the same).
                        ' For example, shunt-only doors 1 and 6 give "00100001".
                        If Row("ShuntOnly") Then
                            If Row("Number") < 5 Then
                                If Row("Number") = 1 Then
                                    Mid(DLBlkTimeZones, 8, 1) = "1"
                                Else
                                    Mid(DLBlkTimeZones, 9 - Row("Number"), 1) = "1"
                                End If
                            Else
                                Mid(DLBlkTimeZones, 8 - Row("Number") + 1, 1) = "1"
                            End If
                        End If
                    Next

                    ' The shunt mask, converted to one character, is placed in front of the
                    ' per-door time-zone characters.
                    tmpTimeZoneCopy = ChrW(calcbin2den(DLBlkTimeZones)) & tmpTimeZoneCopy

                    'SELECT first byte of Door time zone allocations
                    CreatePackage(Enums.PackageType.SETPANEL_TZDOORS, 912, 0, 9, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData.Dispose()
                End Try

                ' On Off time zones for Readers and Message On/Off
                nwdSQL = "SELECT Reader.Number, " &
            "Reader.TimeZone_ID, " &
            "Reader.TimeZoneOnMode, " &
            "Reader.TimeZoneOffMode, " &
            "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Reader.TimeZone_ID) AS TimeZone_Number " &
            " FROM Reader" &
            " WHERE Reader.Panel_ID = @Panel_ID" &
            " ORDER BY Reader.Number "


                TimeZoneData = New DataTable
                Try
                    Using cmGetOnOffTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetOnOffTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetOnOffTZ, TimeZoneData)
                    End Using

                    tmpTimeZoneCopy = New String(Chr(0), 8)
                    tmpIndZoneState = New String(Chr(0), 16) ' Holds the On/Off time zone data

                    For Each Row As DataRow In TimeZoneData.Rows
                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If

                        ' Setting the proper on mode for the time zone
                        Mid(tmpIndZoneState, (Row("Number")), 1) = ChrW(Row("TimeZoneOnMode") + 1)
                        ' Setting the proper off mode for the time zone
                        Mid(tmpIndZoneState, (Row("Number") + 8), 1) = ChrW(Row("TimeZoneOffMode") + 1)
                    Next

                    'SELECT first byte of the reader time zone allocations
                    CreatePackage(Enums.PackageType.SETPANEL_TZREADERS, 4656, 0, 8, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)

                    ' SELECT first byte of the reader on / off time zone allocations
                    CreatePackage(Enums.PackageType.SETPANEL_TZREADERS, 4608, 0, 16, tmpTimeString, tmpIndZoneState, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData.Dispose()
                End Try

                ' Type 10 stops after the reader settings. Type 12 never reaches this block,
                ' because the outer Case does not include it.
                Select Case ACUType
                    Case 10
                        'SLT
                        Exit Sub
                    Case 12
                        'iAM6000
                        Exit Sub
                End Select

                ' IO MODULES.
                ' SELECT first byte of Input time zone allocations

                nwdSQL = "SELECT Input.Number, " &
            "Input.TimeZone_ID, " &
            "Input.Mode, " &
            "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Input.TimeZone_ID) AS TimeZone_Number " &
            " FROM Input" &
            " WHERE Input.Panel_ID = @Panel_ID" &
            " ORDER BY Input.Number "


                Dim TimeZoneData2 As New DataTable
                Try
                    Using cmGetTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetTZ, TimeZoneData2)
                    End Using

                    ' Types 2 and 3 use 8-position input buffers and the others 16. CreatePackage
                    ' is given each buffer's Length, so the block size follows this choice.
                    If ACUType = 2 Or ACUType = 3 Then
                        tmpTimeZoneCopy = New String(Chr(0), 8)
                        tmpIndZoneState = New String(Chr(0), 8)
                    Else
                        tmpTimeZoneCopy = New String(Chr(0), 16)
                        tmpIndZoneState = New String(Chr(0), 16)
                    End If

                    For Each Row As DataRow In TimeZoneData2.Rows
                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If
                        ' Input mode 1 is sent as 2 and mode 0 as 1. Any other mode is sent as 0.
                        Select Case Row("Mode")
                            Case 1   ' normally closed
                                Mid(tmpIndZoneState, (Row("Number")), 1) = Chr(2)
                            Case 0   ' normally open
                                Mid(tmpIndZoneState, (Row("Number")), 1) = Chr(1)
                            Case Else
                                Mid(tmpIndZoneState, (Row("Number")), 1) = Chr(0)
                        End Select

                    Next

                    ' SELECT first byte of Inputs time zone allocations.
                    CreatePackage(Enums.PackageType.SETPANEL_TZAI, 1056, 0, tmpTimeZoneCopy.Length, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)

                    ' SELECT first byte of the Inputs state allocations
                    CreatePackage(Enums.PackageType.SETPANEL_TZAI, 1184, 0, tmpIndZoneState.Length, tmpTimeString, tmpIndZoneState, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData2.Dispose()
                End Try

                nwdSQL = "SELECT AuxiliaryOutput.Number, " &
            "AuxiliaryOutput.TimeZone_ID, " &
            "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = AuxiliaryOutput.TimeZone_ID) AS TimeZone_Number " &
            " FROM AuxiliaryOutput" &
            " WHERE AuxiliaryOutput.Panel_ID = @Panel_ID" &
            " ORDER BY AuxiliaryOutput.Number "

                ' SELECt first byte of Output time zone allocations.
                Dim TimeZoneData3 As New DataTable
                Try
                    Using cmGetTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetTZ, TimeZoneData3)
                    End Using

                    ' Output allocations always use a 16-character buffer indexed by output
                    ' number.
                    tmpTimeZoneCopy = New String(Chr(0), 16)

                    For Each Row As DataRow In TimeZoneData3.Rows
                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If

                    Next

                    ' SELECT first byte of Outputs time zone allocations.
                    CreatePackage(Enums.PackageType.SETPANEL_TZAO, 1361, 0, 16, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData3.Dispose()
                End Try

                ' Types 2 and 3 end here, so only types 0 and 1 upload the IOCB blocks below.
                If ACUType = 2 Or ACUType = 3 Then Exit Sub

                'IOCB On Off time zones for IOCBs
                ' IOCB Inputs
                nwdSQL = "SELECT IOCB.Number, " &
                    "IOCB.TimeZone_ID, " &
                    "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = IOCB.TimeZone_ID) AS TimeZone_Number " &
                    " FROM IOCB" &
                    " WHERE IOCB.Panel_ID = @Panel_ID" &
                    " AND IOCB.Type = 1" &
                    " ORDER BY IOCB.Number "

                Dim TimeZoneData4 As New DataTable
                Try
                    Using cmGetIOCBTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetIOCBTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetIOCBTZ, TimeZoneData4)
                    End Using

                    ' IOCB rows of Type 1 fill a 64-character buffer by IOCB number and are queued
                    ' at 9488.
                    tmpTimeZoneCopy = New String(ChrW("000"), 64)
                    For Each Row As DataRow In TimeZoneData4.Rows
                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If

                    Next

                    CreatePackage(Enums.PackageType.SETPANEL_AUXOUTPUTSUPINPUT, 9488, 0, 64, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData4.Dispose()
                End Try


                nwdSQL = "SELECT IOCB.Number, " &
                    "IOCB.TimeZone_ID, " &
                    "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = IOCB.TimeZone_ID) AS TimeZone_Number " &
                    " FROM IOCB" &
                    " WHERE IOCB.Panel_ID = @Panel_ID" &
                    " AND IOCB.Type = 0" &
                    " ORDER BY IOCB.Number "

                Dim TimeZoneData5 As New DataTable
                Try
                    Using cmGetIOCBTZ As DbCommand = DAL.Common.GetNewCommand(nwdSQL)
                        cmGetIOCBTZ.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Call DAL.Common.FillDataTable(cmGetIOCBTZ, TimeZoneData5)
                    End Using

                    ' IOCB rows of Type 0 use the same 64-position layout and are queued at 9728.
                    tmpTimeZoneCopy = New String(ChrW("000"), 64)

                    For Each Row As DataRow In TimeZoneData5.Rows

                        If IsDBNull(Row("TimeZone_Number")) Then
                            If Equals(Row("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(0)
                            ElseIf Equals(Row("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(255)
                            End If
                        Else
                            Mid(tmpTimeZoneCopy, (Row("Number")), 1) = ChrW(Row("TimeZone_Number"))
                        End If

                    Next

                    CreatePackage(Enums.PackageType.SETPANEL_AUXOUTPUTSUPINPUT, 9728, 0, 64, tmpTimeString, tmpTimeZoneCopy, Panel_ID, Site_ID)
                Catch ex As Exception
                    Throw ex
                Finally
                    TimeZoneData5.Dispose()
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Builds one chunk of door group data from up to eight strings of GroupAccessList. XTurn
    ''' selects positions 1 + 64·XTurn to 64 + 64·XTurn, and for each position the eight strings are
    ''' interleaved. Each byte is emitted unchanged, except that 16 is written twice and values
    ''' above 254 become 255. PkgChkSum is the sum of every emitted byte, and PKgLen is their count.
    ''' For example, XTurn 1 covers positions 65 to 128, giving 512 bytes before any doubling.
    ''' </summary>
    Friend Shared Sub CreateGroupPackage(ByRef GroupAccessList As List(Of String), ByRef SendPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, XTurn As Integer)
        Dim IL As Integer = 0
        Dim Nbval As Integer
        Dim Gc As Integer = 0
        ' Gt is the last list index. Slots beyond it are forced to zero in the output loop.
        Dim Gt As Integer = GroupAccessList.Count - 1
        Dim Tmp As String() = New String(7) {}

        '
        ' Fill the packet with double zeroes.
        '
        While IL <= 7
            ' Each of the eight slots starts as 512 null characters, since ChrW("000") is
            ' character 0. Slots not taken from the list stay that way.
            Tmp(IL) = New String(ChrW("000"), 512)
            IL += 1
        End While

        ' The ByRef outputs are reset so that each call describes only its own chunk.
        SendPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0
        ' Filling the packet.
        For X As Integer = 0 To Gt
            '
            ' Fill the two lines at the bugger.
            '
            If Gc = 8 Then
                Exit For
            Else
                ' At most eight list entries are copied. Any entries after the eighth are not used
                ' by this call.
                Tmp(Gc) = GroupAccessList(X)
                Gc += 1
            End If

        Next

        ' Position-major order: all eight slots for one position are emitted before the next
        ' position starts.
        For Y As Integer = 1 + (XTurn * 64) To 64 + (XTurn * 64)
            For Z As Integer = 0 To 7
                Nbval = AscB(Mid(Tmp(Z), Y, 1))

                ' With three strings in the list, slots 3 to 7 are emitted as 0 whatever their
                ' buffers hold.
                If Z > Gt Then
                    Nbval = 0
                End If

                Select Case Nbval
                    Case 0
                        SendPkg = SendPkg & vbNullChar
                        PkgChkSum = PkgChkSum + 0
                        PKgLen = PKgLen + 1
                    Case 1 To 254
                        SendPkg = SendPkg & ChrW(Nbval)
                        PkgChkSum = PkgChkSum + Nbval
                        ' A 16 is emitted twice and counted twice in both the checksum and the
                        ' length. For example, the bytes 16, 5 produce 16, 16, 5 with checksum 37
                        ' and length 3.
                        If Nbval = 16 Then
                            SendPkg = SendPkg & ChrW(Nbval)
                            PkgChkSum = PkgChkSum + Nbval
                            PKgLen = PKgLen + 1
                        End If
                        PKgLen = PKgLen + 1
                    ' Any value above 254 is sent as 255 and adds 255 to the checksum.
                    Case Else
                        SendPkg = SendPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                        PKgLen = PKgLen + 1
                End Select

            Next

        Next

    End Sub

    ''' <summary>
    ''' Builds the next chunk of elevator group data from exactly 40 floor strings, which LoadGroup
    ''' guarantees by padding. It starts at position GroupIndex + 1, emits the character at that
    ''' position from every floor, and uses the same escaping and checksum as CreateGroupPackage.
    ''' After each position it stops once PKgLen reaches 820 and stores that position in GroupIndex,
    ''' so the next call resumes just after it. GroupIndex becomes -1 when the data is finished.
    ''' </summary>
    Friend Shared Sub CreateElevGroupPackage(ByRef GroupAccessList As List(Of String), ByRef SPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef GroupIndex As Integer)
        Dim Nbval As Integer
        Dim tmpStartIndex As Integer = GroupIndex + 1
        Dim Y As Integer

        SPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0


        For Y = tmpStartIndex To 512
            For Z As Integer = 0 To 39
                ' Floors 0 to 39 are read at the same position, so each position adds at least 40
                ' bytes.
                Nbval = AscB(Mid(GroupAccessList(Z), Y, 1))
                Select Case Nbval
                    Case 0
                        SPkg = SPkg & vbNullChar
                        PkgChkSum = PkgChkSum + 0
                        PKgLen = PKgLen + 1
                    Case 1 To 254
                        SPkg = SPkg & ChrW(Nbval)
                        PkgChkSum = PkgChkSum + Nbval
                        ' Doubling 16 here follows the same rule as in CreateGroupPackage, so both
                        ' the checksum and the length count the extra byte.
                        If Nbval = 16 Then
                            SPkg = SPkg & ChrW(Nbval)
                            PkgChkSum = PkgChkSum + Nbval
                            PKgLen = PKgLen + 1
                        End If
                        PKgLen = PKgLen + 1
                    Case Else
                        SPkg = SPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                        PKgLen = PKgLen + 1
                End Select
            Next
            ' Without any doubled 16s, each position adds 40 bytes, so the limit is reached after
            ' 21 positions (840 bytes). A first call from GroupIndex 0 therefore covers positions
            ' 1 to 21 and leaves GroupIndex at 21.
            If PKgLen >= 820 Then
                GroupIndex = Y
                Exit For
            End If
        Next
        ' After a full loop Y is 513, and a stop at position 512 also satisfies this test. Both
        ' cases report completion with -1 instead of a resume position.
        If Y >= 512 Then
            GroupIndex = -1
        End If


    End Sub

End Class
