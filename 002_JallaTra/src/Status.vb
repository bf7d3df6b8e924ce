''' <summary>
''' Polls access-control panels over a COM or network link and turns their replies into database
''' state. GetStatus opens the panel's port and has CheckStatus send one status request and set the
''' panel's response, alarm and transaction flags. It then counts unanswered polls in a row, writes
''' Alarm rows and output-module messages at 10 and 20 failures and again when a panel answers after
''' reaching 20, and ends with one DeviceStatus update. Most Poll functions share one exchange:
''' build a download package for a serial and memory range, send it, receive and verify the reply,
''' cancel the package on any failure, and otherwise turn the reply bytes into status letters or
''' digits in the ByRef Answer. The Update methods take such strings, load the panel's devices from
''' the database and write one value per device, so each string position must match a device number
''' or the row order they use. All members are Shared, so the only state they share lives in the
''' Panel objects passed in and in the database.
''' </summary>
Friend Class Status
    ''' <summary>
    ''' Sends one status request to the panel and records its answer on the panel's flags; GetStatus
    ''' reads GotStatusResponse right after this returns to choose between error counting and
    ''' recovery. The three flags are cleared first, so a failed send, an empty reply, a rejected
    ''' verification or an unexpected first character leaves the panel marked as unanswered with no
    ''' alarms or transactions. Values from the previous poll are never carried over.
    ''' </summary>
    Private Shared Sub CheckStatus(ByRef P As Panel)
        P.HasAlarms = False
        P.HasTransactions = False
        P.GotStatusResponse = False
        ' The opcode is picked by priority: a DGA parent wins over everything, then an SDAC panel
        ' gets CHECK_STATUS_LOW, and every other panel gets CHECK_STATUS. The same nested If is
        ' repeated for VerifyData below, so both must change together or replies will be checked
        ' against a different opcode than the one sent.
        Dim PackageData As String = JallaTra.PackagesComm.GsAssembleDataPackage(If(P.Parent.IsDGA, Enums.OptCodes.DGA_CHECK_STATUS, If(P.Type = Enums.PanelType.SDAC, Enums.OptCodes.CHECK_STATUS_LOW, Enums.OptCodes.CHECK_STATUS)), P.Serial, String.Empty)
        Dim DataLength As Long

        ' When usingnic is False the request is always sent; when it is True the request is sent
        ' only while the socket reports Connected, otherwise the flags stay cleared and the poll
        ' counts as unanswered.
        If Not SharedValues.usingnic OrElse SharedValues.Socket.Connected Then
            If JallaTra.PackagesComm.Senddata(PackageData) Then
                ' The reply is read back from PackageData after this call, replacing the request
                ' text; a receive failure or an empty reply skips all parsing.
                If JallaTra.PackagesComm.ReceiveDataPkg(PackageData, DataLength) AndAlso Len(PackageData) > 0 Then
                    Dim datavalide As Boolean = False
                    ' datavalide acts as an error flag here: only a False result lets the reply be
                    ' parsed below.
                    JallaTra.PackagesComm.VerifyData(PackageData, DataLength, If(P.Parent.IsDGA, Enums.OptCodes.DGA_CHECK_STATUS, If(P.Type = Enums.PanelType.SDAC, Enums.OptCodes.CHECK_STATUS_LOW, Enums.OptCodes.CHECK_STATUS)), datavalide)
                    ' A reply counts as a status response only when its first character is "F" or
                    ' "T"; anything else is ignored even though verification passed.
                    If Not datavalide AndAlso (Mid(PackageData, 1, 1) = "F" Or Mid(PackageData, 1, 1) = "T") Then
                        P.GotStatusResponse = True
                        ' The first character carries the alarm flag and the second the
                        ' transaction flag, each set only by "T". Example: a reply starting "FT"
                        ' marks transactions pending with no alarms.
                        If Mid(PackageData, 1, 1) = "T" Then
                            P.HasAlarms = True
                        End If
                        If Mid(PackageData, 2, 1) = "T" Then
                            P.HasTransactions = True
                        End If
                        ' A third byte of value 1 sets TransactionLength to 34. Any other third
                        ' byte, or a two-character reply, leaves the panel's previous
                        ' TransactionLength as it was, because nothing here resets it. The length
                        ' check keeps Mid from reading past a short reply.
                        If PackageData.Length >= 3 AndAlso Utils.AscB(CChar(Mid(PackageData, 3, 1))) = 1 Then
                            P.TransactionLength = 34
                        End If
                    End If

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Polls one panel and keeps its communication-error bookkeeping in DeviceStatus and Alarm.
    ''' Because of On Error Resume Next, a failure while opening the port, polling or making any
    ''' database call does not reach the caller. Execution continues with the next statement, so a
    ''' failed alarm insert still lets the status update run.
    ''' </summary>
    Public Shared Sub GetStatus(ByRef P As Panel)
        On Error Resume Next

        ' SQL collects an optional ", Status = n" clause and SQL2 an optional LastPolled clause;
        ' both stay Nothing when not needed, and String.Format then inserts them as empty text.
        Dim SQL As String = Nothing
        Dim SQL2 As String = Nothing
        ' Only COM and NIC connections open a port here; for any other connection type nothing is
        ' opened, yet CheckStatus still runs over whatever link is current.
        Select Case P.ConnectionType
            Case Enums.ConnectionType.COM
                Commands.OpenComPort(P.Port, P.PortSpeed, P.Site_ID)

            Case Enums.ConnectionType.NIC
                Commands.OpenNICPort(P.IP, P.Site_ID, P.Port, P.Parent)

        End Select

        'Check status
        CheckStatus(P)

        ' Panels with Status 3 are handled separately at the end: they never count errors or raise
        ' comms alarms, and they only get LastPolled refreshed when they answer.
        If P.Status <> 3 Then
            If Not P.GotStatusResponse Then
                ' ErrorCount counts unanswered polls in a row; it is kept on the panel object, so
                ' the count carries over between calls only as long as the same Panel instance is
                ' reused.
                P.ErrorCount += 1

                ' Equality rather than a threshold makes each alarm fire once per run of failures.
                ' Trace: polls 1 to 9 only count. Poll 10 writes TransType 99, and poll 20 writes
                ' TransType 98 and sets Status 2. Poll 21 raises the count to 21, matches neither
                ' test and is clamped back to 20, so no further alarms are written while the panel
                ' stays silent.
                If P.ErrorCount = 10 Then
                    Dim SQLQuery As String
                    ' The alarm row is parameterised and gets its ID from NEWID() on the server;
                    ' TransType, Status 'N', Type and DeviceType are fixed literals in the text.
                    SQLQuery = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) VALUES (NEWID(), @Site_ID, @Panel_ID, 99, @DateTime, 'N', 1, 6, @Device_Number)"
                    ' One UTC timestamp is taken and used for both the Alarm row and the
                    ' output-module message, so both carry the same time.
                    Dim d As DateTime = DateTime.UtcNow
                    Using con As Common.DbConnection = DAL.Common.GetNewConnection
                        Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQLQuery, con)
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, P.Site_ID))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, P.ID))
                            ' The DateTime parameter is passed as text formatted to whole seconds,
                            ' so any fraction of a second in d is dropped from the stored row.
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(d, "yyyy-MM-dd HH:mm:ss")))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DAL.DbDataType.Int, 4, P.Number))

                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                        End Using
                    End Using
                    ' The same event is pushed to the parent's output module with code 99; the
                    ' Guid.Empty and empty-string arguments fill slots this event has no value
                    ' for.
                    P.Parent.OutputModuleSettings.Send(99, d, P.Number, P.Name, Guid.Empty, P.ID, P.Name, P.Site_ID, P.SiteCustomID, P.SiteName, Guid.Empty, String.Empty, Guid.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                ElseIf P.ErrorCount = 20 Then
                    ' Reached only when the count is exactly 20, the second failure milestone; it
                    ' mirrors the block above with TransType 98 and its own timestamp.
                    Dim SQLQuery As String
                    Dim d As DateTime = DateTime.UtcNow
                    SQLQuery = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) VALUES (NEWID(), @Site_ID, @Panel_ID, 98, @DateTime, 'N', 1, 6, @Device_Number)"
                    Using con As Common.DbConnection = DAL.Common.GetNewConnection
                        Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQLQuery, con)
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, P.Site_ID))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, P.ID))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(d, "yyyy-MM-dd HH:mm:ss")))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DAL.DbDataType.Int, 4, P.Number))
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                        End Using
                    End Using
                    P.Parent.OutputModuleSettings.Send(98, d, P.Number, P.Name, Guid.Empty, P.ID, P.Name, P.Site_ID, P.SiteCustomID, P.SiteName, Guid.Empty, String.Empty, Guid.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                End If

                ' Marks the panel as status 2 once it has failed at least 20 times in a row. The
                ' check on the current status keeps the ", Status = 2" clause from being written
                ' again on each later failed poll.
                If P.Status <> 2 AndAlso P.ErrorCount >= 20 Then
                    SQL = ", Status = 2"
                    P.Status = 2
                    P.ErrorCount = 20

                End If
                ' Caps the counter at 20 so it cannot grow without limit, and so the recovery test
                ' below, which needs at least 20, stays reachable.
                If P.ErrorCount > 20 Then
                    P.ErrorCount = 20
                End If

            Else
                ' The panel answered. When its stored status is anything other than 0, the UPDATE
                ' below writes Status = 0 in the same statement that clears the error count.
                If P.Status <> 0 Then
                    SQL = ", Status = 0"
                End If
                ' A recovery alarm (TransType 97) is written only when the panel comes back after
                ' reaching 20 failures; answering after, say, 12 failures resets the count with no
                ' alarm.
                If P.ErrorCount >= 20 Then
                    Dim SQLQuery As String
                    Dim d As DateTime = DateTime.UtcNow
                    SQLQuery = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) VALUES (NEWID(), @Site_ID, @Panel_ID, 97, @DateTime, 'N', 1, 6, @Device_Number)"
                    Using con As Common.DbConnection = DAL.Common.GetNewConnection
                        Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQLQuery, con)
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, P.Site_ID))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, P.ID))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(d, "yyyy-MM-dd HH:mm:ss")))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DAL.DbDataType.Int, 4, P.Number))
                            con.Open()
                            cmd.ExecuteNonQuery()
                            con.Close()
                        End Using
                    End Using
                    P.Parent.OutputModuleSettings.Send(97, d, P.Number, P.Name, Guid.Empty, P.ID, P.Name, P.Site_ID, P.SiteCustomID, P.SiteName, Guid.Empty, String.Empty, Guid.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                End If
                ' Cleared only after the recovery check, because that check reads the old count.
                P.ErrorCount = 0
                ' LastPolled is written only for an answered poll, as a UTC text literal to whole
                ' seconds built into the SQL rather than passed as a parameter.
                SQL2 = String.Format(", LastPolled = '{0}' ", Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss"))

            End If
            ' One UPDATE carries everything: CommsErrorCount becomes NULL when the count is 0 and
            ' the number otherwise, followed by the LastPolled clause and then the Status clause.
            ' Example after the 20th failure: "SET CommsErrorCount = 20 , Status = 2". After a
            ' later answer from a status 2 panel: "SET CommsErrorCount = NULL , LastPolled = '...'
            ' , Status = 0". The device ID is formatted into the text as a quoted string.
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(String.Format("UPDATE DeviceStatus SET CommsErrorCount = {0} {1} {2} WHERE DeviceStatus.Device_ID = '{3}' ", If(P.ErrorCount = 0, "NULL", P.ErrorCount.ToString()), SQL2, SQL, P.ID.ToString()), con)
                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()
                End Using
            End Using

        ElseIf P.Status = 3 AndAlso P.GotStatusResponse Then
            ' A status 3 panel that answered only has LastPolled refreshed; one that did not
            ' answer writes nothing at all.
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET LastPolled = @DateTime WHERE DeviceStatus.Device_ID = @Panel_ID ", con)
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, P.ID))
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))

                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()
                End Using
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Reads the panel memory range given by MemoryLocation, MemoryAmount and MemoryBank and turns
    ''' up to eight reply bytes into two-character codes, "UK" or "LK", appended to Answer. Answer
    ''' is extended rather than replaced, so it needs to come in empty for positions to line up. The
    ''' codes match what UpdateDoorStatus reads, two characters per door. Returns True only when
    ''' send, receive and verification all succeed.
    ''' </summary>
    Public Shared Function PollDoorStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim DataLength As Long
        Dim I As Integer
        Dim J As Integer
        Dim Res As Integer

        ' CreateDownloadPackage builds the request in PackageData from the serial and memory
        ' range; the incoming PackageData value only serves as the buffer for it.
        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)
        If JallaTra.PackagesComm.Senddata(PackageData) Then

            If JallaTra.PackagesComm.ReceiveDataPkg(PackageData, DataLength) Then

                ' Res receives the verification result; zero means the reply was accepted.
                JallaTra.PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, Res)
                If Not Res Then
                    ' Only the first eight bytes are used, however long the reply is, giving at
                    ' most 16 characters.
                    For I = 1 To Len(PackageData)
                        If I > 8 Then
                            Exit For
                        End If
                        J = Utils.AscB(CChar(Mid(PackageData, I, 1)))
                        ' A byte with any of bits 0x80, 0x02 or 0x01 set yields "UK"; only when
                        ' all three are clear does it yield "LK". Example: 0x40 gives "LK", 0x41
                        ' gives "UK".
                        If (J And &H80) Or (J And &H2) Or (J And &H1) Then
                            Answer = Answer & "UK"
                        Else
                            Answer = Answer & "LK"
                        End If
                    Next

                    ' Padblank is given 16, the width of eight two-character codes, so the length
                    ' is fixed even when the reply had fewer than eight bytes.
                    Answer = Utils.Padblank(Answer, 16)
                    Return True
                Else
                    ' Verification failed: the pending package is cancelled before returning, the
                    ' same as for a send or receive failure below.
                    PackagesComm.CancelPackage()
                    Return False
                End If
            End If
        End If
        PackagesComm.CancelPackage()
        Return False

    End Function
    ''' <summary>
    ''' Reads auxiliary output states and adds one character per output to Answer: "O" for a set
    ''' bit, "F" for a clear one. The memory location and panel type decide which bytes and bits are
    ''' used. The EC1000 and EC2000 case replaces Answer with 40 characters, while the other cases
    ''' append. Panel types not listed leave Answer unchanged but still return True after a good
    ''' exchange.
    ''' </summary>
    Public Shared Function PollAuxOutputStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String, ByVal PanelType As Enums.PanelType) As Boolean
        Dim DataLength As Long
        Dim Res As Boolean
        Dim ResError As Integer
        Dim J As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)
        Res = JallaTra.PackagesComm.Senddata(PackageData)

        ' PackageData is cleared after the send, so a failed send leaves it Nothing, whose Len is
        ' 0. The failure test below then catches it without a separate branch.
        PackageData = Nothing
        If Res Then
            Res = JallaTra.PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ' A receive failure becomes a non-zero ResError so the single test below handles
                ' it.
                ResError = -1
                PackageData = Nothing
            Else
                JallaTra.PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        End If

        ' Fails when the reply is empty or ResError is non-zero; the Or is evaluated on numbers,
        ' so any non-zero ResError makes the condition true.
        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
            Return False
        End If

        ' For memory location 1716 the layout does not depend on panel type: bits 0 to 7 of the
        ' first byte give eight flags, lowest bit first. Example: a first byte of 0x05 gives
        ' "OFOFFFFF".
        If MemoryLocation = 1716 Then
            For J = 0 To 7
                If Utils.AscB(CChar(Mid(PackageData, 1, 1))) And (2 ^ J) Then
                    Answer = Answer & "O"
                Else
                    Answer = Answer & "F"
                End If
            Next J
        Else
            Select Case PanelType
                ' CA8000 reads its eight outputs from the second reply byte, lowest bit first.
                Case Enums.PanelType.CA8000
                    For J = 0 To 7
                        If (Utils.AscB(CChar(Mid(PackageData, 2, 1))) And (2 ^ J)) Then
                            Answer = Answer & "O"
                        Else
                            Answer = Answer & "F"
                        End If
                    Next J

                ' CA4000 splits across two bytes: outputs 1 to 4 come from bits 4 to 7 of the
                ' first byte, and outputs 5 to 8 from bits 0 to 3 of the second. Example: bytes
                ' 0x30 and 0x01 give "OOFFOFFF".
                Case Enums.PanelType.CA4000
                    For J = 0 To 7
                        If J < 4 Then
                            If Utils.AscB(CChar(Mid(PackageData, 1, 1))) And (2 ^ (J + 4)) Then
                                Answer = Answer & "O"
                            Else
                                Answer = Answer & "F"
                            End If
                        Else
                            If Utils.AscB(CChar(Mid(PackageData, 2, 1))) And (2 ^ (J - 4)) Then
                                Answer = Answer & "O"
                            Else
                                Answer = Answer & "F"
                            End If
                        End If
                    Next J

                ' CA200 uses bits 2 to 7 of the first byte, giving six characters; bits 0 and 1
                ' are not reported.
                Case Enums.PanelType.CA200
                    For J = 2 To 7
                        If (Utils.AscB(CChar(Mid(PackageData, 1, 1))) And (2 ^ J)) Then
                            Answer = Answer & "O"
                        Else
                            Answer = Answer & "F"
                        End If
                    Next J

                ' CA100 and SDAC share the CA200 layout: bits 2 to 7 of the first byte, six
                ' characters.
                Case Enums.PanelType.CA100, Enums.PanelType.SDAC
                    For J = 2 To 7
                        If (Utils.AscB(CChar(Mid(PackageData, 1, 1))) And (2 ^ J)) Then
                            Answer = Answer & "O"
                        Else
                            Answer = Answer & "F"
                        End If
                    Next J

                ' EC1000 and EC2000 read five bytes into two 20-character buffers that start as
                ' all "F", so any position not set to "O" below reads as off.
                Case Enums.PanelType.EC1000, Enums.PanelType.EC2000
                    Dim Answer1 As String = New String("F"c, 20)
                    Dim Answer2 As String = New String("F"c, 20)

                    Dim ALB1 As Integer = Utils.AscB(CChar(Mid(PackageData, 1, 1)))
                    Dim ALB2 As Integer = Utils.AscB(CChar(Mid(PackageData, 2, 1)))
                    Dim ALB3 As Integer = Utils.AscB(CChar(Mid(PackageData, 3, 1)))
                    Dim ALB4 As Integer = Utils.AscB(CChar(Mid(PackageData, 4, 1)))
                    Dim ALB5 As Integer = Utils.AscB(CChar(Mid(PackageData, 5, 1)))

                    ' Positions by byte: the first byte fills 1 to 8 of the first buffer, the
                    ' second 9 to 16, and the low four bits of the third 17 to 20. The high four
                    ' bits of the third byte fill 1 to 4 of the second buffer, the fourth byte 5
                    ' to 12 and the fifth 13 to 20. Example: bit 2 of the fourth byte lands at
                    ' position 7 of the second buffer, which is position 27 of the joined answer.
                    For J = 0 To 7
                        If ALB1 And (2 ^ J) Then
                            Mid(Answer1, J + 1, 1) = "O"
                        Else
                            Mid(Answer1, J + 1, 1) = "F"
                        End If

                        If ALB2 And (2 ^ J) Then
                            Mid(Answer1, ((J + 1) + 8), 1) = "O"
                        Else
                            Mid(Answer1, ((J + 1) + 8), 1) = "F"
                        End If

                        If J < 4 Then
                            If (ALB3 And (2 ^ J)) Then
                                Mid(Answer1, ((J + 1) + 16), 1) = "O"
                            Else
                                Mid(Answer2, ((J + 1) + 16), 1) = "F"
                            End If
                        Else
                            If (ALB3 And (2 ^ J)) Then
                                Mid(Answer2, ((J - 4) + 1), 1) = "O"
                            Else
                                Mid(Answer2, ((J - 4) + 1), 1) = "F"
                            End If
                        End If

                        If (ALB4 And (2 ^ J)) Then
                            Mid(Answer2, ((J + 4) + 1), 1) = "O"
                        Else
                            Mid(Answer2, ((J + 4) + 1), 1) = "F"
                        End If

                        If (ALB5 And (2 ^ J)) Then
                            Mid(Answer2, ((J + 12) + 1), 1) = "O"
                        Else
                            Mid(Answer2, ((J + 12) + 1), 1) = "F"
                        End If
                    Next J

                    ' The two buffers are joined into a 40-character answer, which replaces any
                    ' earlier content of Answer.
                    Answer = Answer1 & Answer2

            End Select
        End If

        ' Res still holds the receive result here, which is True on every path that reaches this
        ' line.
        Return Res
    End Function

    ''' <summary>
    ''' Reads a panel memory range and returns the verified reply bytes unchanged in Answer for the
    ''' caller to interpret. On failure Answer keeps its incoming value.
    ''' </summary>
    Public Shared Function PollPanelTypeStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim DataLength As Long
        Dim ResError As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)

        ' Res is an Integer here; a Boolean True stored in it becomes -1, which converts back to
        ' True on return.
        Dim Res As Integer = JallaTra.PackagesComm.Senddata(PackageData)
        PackageData = Nothing
        If Res Then
            Res = JallaTra.PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ResError = -1
                PackageData = Nothing
            Else
                JallaTra.PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        End If

        ' Same failure test as the other polls: an empty reply, a failed send or receive, or a
        ' non-zero verification result cancels the package, and False is returned below.
        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
        Else
            Answer = PackageData
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Same exchange as PollPanelTypeStatus: reads a memory range and, on success, returns the raw
    ''' reply in Answer. On failure the package is cancelled, Answer is left as passed in and the
    ''' result is False.
    ''' </summary>
    Public Shared Function PollEpromStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim DataLength As Long
        Dim ResError As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)

        Dim Res As Integer = JallaTra.PackagesComm.Senddata(PackageData)
        PackageData = Nothing
        If Res Then
            Res = JallaTra.PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ResError = -1
                PackageData = Nothing
            Else
                JallaTra.PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        End If

        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
        Else
            Answer = PackageData
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Reads IOCB output bytes and turns each of the first 64 into one letter, "A", "T", "F" or
    ''' "O", at the matching position of a 64-character Answer. These are the letters
    ''' UpdateIOCBStatus handles for Type 0, one character per IOCB number.
    ''' </summary>
    Public Shared Function PollIOCBOutputStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim DataLength As Long
        Dim I As Integer
        Dim ResError As Integer
        Dim Res As Boolean

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)

        Res = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Res Then
            Res = PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ResError = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        End If

        ' On failure it returns here, leaving Answer as passed in.
        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
            Return Res
        End If

        ' The answer starts as 64 "A" characters, so a byte whose value is in none of the lists
        ' below leaves "A" at its position.
        Answer = New String("A"c, 64)
        Dim J As String
        For I = 1 To 64
            ' Hex gives uppercase digits without a leading zero, so a zero byte becomes "0" and
            ' 0x14 becomes "14"; the Case lists are written in that form and must stay so.
            J = Hex(Utils.AscB(CChar(Mid(PackageData, I, 1))))
            ' Each byte is matched against fixed value lists: 0 gives "A", and the other three
            ' lists give "T", "F" and "O". Example: 0x34 is in the first list and gives "T", 0xB4
            ' is in the last and gives "O", and 0x01 matches none and stays "A".
            Select Case J
                Case "0"
                    Mid(Answer, I, 1) = "A"
                Case "20", "30", "10", "28", "38", "18", "14", "34"
                    Mid(Answer, I, 1) = "T"
                Case "40", "60", "50", "70", "54", "74", "68"
                    Mid(Answer, I, 1) = "F"
                Case "80", "A0", "90", "B0", "94", "B4", "A8"
                    Mid(Answer, I, 1) = "O"
            End Select
        Next

        Return Res
    End Function

    ''' <summary>
    ''' Sends an IOCB package built from the serial, the Set_Panel_Inputs opcode and MemoryAmount,
    ''' then reports whether the panel acknowledged it. The PackageData argument is overwritten
    ''' before use, so its incoming value plays no part. When the send fails it returns False
    ''' without waiting for an acknowledgement.
    ''' </summary>
    Public Shared Function PulseIOCBOutput(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryAmount As Long) As Boolean
        PackageData = PackagesComm.gsAssembleDataPackageIOCB(Enums.OptCodes.Set_Panel_Inputs, SerialNumber, MemoryAmount)
        If PackagesComm.Senddata(PackageData) Then
            ' The result is set by assigning to the function name; CheckAck decides success only
            ' after a successful send.
            PulseIOCBOutput = PackagesComm.CheckAck()
        Else
            PulseIOCBOutput = False
        End If

    End Function

    ''' <summary>
    ''' Reads a memory range and appends every reply byte to Answer as eight "1"/"0" characters,
    ''' most significant bit first. Example: bytes 0xA0 and 0x01 append "1010000000000001".
    ''' UpdateIOCBStatus with Type 1 tests characters of this form alongside a PollSIStatus string.
    ''' </summary>
    Public Shared Function PollIOCBInputStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim DataLength As Long
        Dim ResError As Integer, Res As Boolean

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)

        If PackagesComm.Senddata(PackageData) Then
            PackageData = Nothing
            Res = PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ResError = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        Else
            ' Clearing PackageData on a failed send makes its Len 0, so the test below cancels the
            ' package; Res stays False in that case.
            PackageData = Nothing
        End If

        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
        Else
            ' Every byte of the reply is converted with no length limit, so Answer grows by eight
            ' characters per reply byte.
            For Each PckByte As Char In PackageData
                For J As Integer = 7 To 0 Step -1
                    Answer &= If(CBool(Utils.AscB(PckByte) And (1 << J)), "1", "0")
                Next
            Next
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Reads a memory range and builds one of two answers chosen by lockerstatus. When it is False,
    ''' 64 bytes become one letter each; when it is True, 255 bytes become "S" or "N". lockerstatus
    ''' is only read here. On failure the package is cancelled and False is returned with Answer
    ''' unchanged.
    ''' </summary>
    Public Shared Function PollSIStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoyrAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String, ByRef lockerstatus As Boolean) As Boolean
        Dim DataLength As Long
        Dim Res As Boolean, ResError As Integer
        Dim I As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoyrAmount), MemoryBank)

        Res = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Res Then
            Res = PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ResError = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        End If

        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
            Return Res
        Else

            If Not lockerstatus Then
                ' Starts as 64 "A" characters, so a byte with neither bit 0x80 nor 0x40 set keeps
                ' "A".
                Answer = New String("A"c, 64)
                For I = 1 To 64
                    ' Bits 0x40 and 0x80 decide the letter: both set gives "B", 0x40 alone gives
                    ' "X" and 0x80 alone gives "D". Example: 0xC0 gives "B", 0x40 "X", 0x80 "D"
                    ' and 0x3F "A".
                    If (Utils.AscB(CChar(Mid(PackageData, I, 1))) And &H80) Or (Utils.AscB(CChar(Mid(PackageData, I, 1))) And &H40) Then
                        If (Utils.AscB(CChar(Mid(PackageData, I, 1))) And &H40) Then
                            If Utils.AscB(CChar(Mid(PackageData, I, 1))) And &H80 Then
                                Mid(Answer, I, 1) = "B"
                            Else
                                Mid(Answer, I, 1) = "X"
                            End If
                        Else
                            Mid(Answer, I, 1) = "D"
                        End If

                    End If
                Next I
            Else
                ' The 255-character answer starts as all "N"; only a byte of value 255 becomes
                ' "S", and every other value, not just 0, stays "N".
                Answer = New String("N"c, 255)
                For I = 1 To 255
                    Select Case Utils.AscB(CChar(Mid(PackageData, I, 1)))
                        Case 0
                            Mid(Answer, I, 1) = "N"
                        Case 255
                            Mid(Answer, I, 1) = "S"
                    End Select
                Next I
            End If

        End If
        Return Res
    End Function

    ''' <summary>
    ''' Reads reader access modes and appends one digit per reader for up to eight reply bytes, then
    ''' pads the result to eight characters. UpdateReaderMode reads strings of this form one
    ''' character per reader in number order.
    ''' </summary>
    Public Shared Function PollreaderaccessStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim DataLength As Long
        Dim Res As Boolean, ResError As Integer
        Dim I, M As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)

        Res = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Res Then
            Res = PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ResError = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        End If

        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
            Return Res
        Else
            ' Bytes past the eighth are ignored; the I > 7 test ends the loop early for longer
            ' replies.
            For I = 0 To Len(PackageData) - 1
                If I > 7 Then
                    Exit For
                End If
                M = Utils.AscB(CChar(Mid(PackageData, (I + 1), 1)))
                ' Byte values map as follows: 0 and 1 give "0", 2 gives "1" and 3 gives "2". Any
                ' other value appends nothing, so the characters for later bytes move one place
                ' earlier. Example: bytes 2, 7 and 3 give "12".
                Select Case M
                    Case 0
                        Answer &= "0"
                    Case 1
                        Answer &= "0"
                    Case 2
                        Answer &= "1"
                    Case 3
                        Answer &= "2"
                End Select

            Next I
            ' Padblank is given 8, one character per possible reader.
            Answer = Utils.Padblank(Answer, 8)
        End If

        Return Res
    End Function
    ''' <summary>
    ''' Reads 32 bytes of time-zone states and expands them bit by bit into a 254-character string
    ''' in tmpsvranswer, "O" for a set bit and "F" for a clear one. UpdateTZStatus reads strings of
    ''' this form by time-zone number.
    ''' </summary>
    Public Shared Function PollTZStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef tmpsvranswer As String) As Boolean
        Dim DataLength As Long
        Dim ResError As Integer
        Dim J As Integer
        Dim Res As Boolean

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, CInt(MemoryAmount), MemoryBank)

        Res = PackagesComm.Senddata(PackageData)

        PackageData = Nothing

        If Res Then
            Res = PackagesComm.ReceiveDataPkg(PackageData, DataLength)
            If Not Res Then
                ResError = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, DataLength, Enums.OptCodes.Verify_Data, ResError)
            End If
        End If

        If CBool(Len(PackageData) = 0) Or ResError Then
            Res = False
            PackagesComm.CancelPackage()
        Else
            ' 254 is 31 full bytes of eight bits plus six bits from the last byte.
            tmpsvranswer = New String("F"c, 254)

            Dim TNum As Integer = 0
            For J = 1 To 32
                TNum = Utils.AscB(CChar(Mid(PackageData, J, 1)))

                ' Byte &H20, the 32nd and last, contributes only bits 0 to 5. The highest position
                ' is therefore 31*8+5+1 = 254, and the string is never written past its end.
                For M As Integer = 0 To If(J = &H20, 5, 7)
                    If TNum And (2 ^ M) Then
                        ' Bit M of byte J lands at position (J-1)*8+M+1. Example: bit 3 of the
                        ' second byte goes to position 12, and a first byte of 0x03 sets positions
                        ' 1 and 2 to "O".
                        Mid(tmpsvranswer, (((J - 1) * 8) + M) + 1, 1) = "O"
                    Else
                        Mid(tmpsvranswer, (((J - 1) * 8) + M) + 1, 1) = "F"
                    End If
                Next M

            Next J

        End If
        Return Res
    End Function
    ''' <summary>
    ''' Writes each door's ArmedStatus from a PollDoorStatus answer. Doors are read in number order
    ''' and matched to two-character codes by their row position, not by door number: the first row
    ''' reads characters 1 and 2, and the third reads 5 and 6. "LK" gives ArmedStatus 1; anything
    ''' else, including text past the end of Answer, gives 2.
    ''' </summary>
    Public Shared Sub UpdateDoorStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim R As Integer
        Dim dt As New DataTable

        Try
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("SELECT Door.ID, Door.Number FROM Door WHERE Door.Panel_ID = @Panel_ID ORDER BY Door.Number")

                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(cmd, dt)
            End Using

            ' R is the start of the current two-character code; it moves on by two per row.
            R = 1 : Dim Row As DataRow
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                ' One connection and one command serve every row; the parameters are created once
                ' without values and refilled for each door.
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Door_ID ", con)
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@Door_ID", DAL.DbDataType.UniqueIdentifier, 16))
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DAL.DbDataType.DateTime, 8))
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatus", DAL.DbDataType.Int, 4))

                    con.Open()

                    For Each Row In dt.Rows
                        cmd.Parameters("@Door_ID").Value = Row("ID")
                        ' Each door gets its own UtcNow reading, so rows written in one call can
                        ' differ slightly in ArmedStatusUpdateOn.
                        cmd.Parameters("@ArmedStatusUpdateOn").Value = DateTime.UtcNow
                        cmd.Parameters("@ArmedStatus").Value = If(Mid(Answer, R, 2) = "LK", 1, 2)
                        cmd.ExecuteNonQuery()
                        R += 2

                    Next

                    con.Close()

                End Using

            End Using

        Catch ex As Exception
            Throw ex

        Finally
            ' The table is disposed on both the success and error paths.
            dt.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes each input's ArmedStatus from the character at its Input.Number in Answer: "A" gives
    ''' 1 and anything else gives 2. A number past the end of Answer reads as empty text and so
    ''' gives 2. Mid requires numbers of at least 1.
    ''' </summary>
    Public Shared Sub UpdateInputStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim dt As New DataTable

        Try
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("SELECT Input.ID, Input.Number FROM Input WHERE Input.Panel_ID = @Panel_ID ORDER BY Input.Number")
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(cmd, dt)
            End Using

            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Input_ID ", con)
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@Input_ID", DAL.DbDataType.UniqueIdentifier, 16))
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DAL.DbDataType.DateTime, 8))
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatus", DAL.DbDataType.Int, 4))

                    con.Open()

                    ' Rows are addressed by number, so gaps in the numbering simply skip
                    ' characters of Answer.
                    For Each Row As DataRow In dt.Rows
                        cmd.Parameters("@Input_ID").Value = Row("ID")
                        cmd.Parameters("@ArmedStatusUpdateOn").Value = DateTime.UtcNow
                        cmd.Parameters("@ArmedStatus").Value = If(Mid(Answer, CInt(Row("Number")), 1) = "A", 1, 2)
                        cmd.ExecuteNonQuery()
                    Next

                    con.Close()

                End Using

            End Using

        Catch ex As Exception
            Throw ex
        Finally
            dt.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes each auxiliary output's ArmedStatus from the character at its AuxiliaryOutput.Number
    ''' in Answer, using the letters PollAuxOutputStatus produces: "O" gives 1 and anything else
    ''' gives 2.
    ''' </summary>
    Public Shared Sub UpdateAuxOutputStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim dt As New DataTable

        Try
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("SELECT AuxiliaryOutput.ID, AuxiliaryOutput.Number FROM AuxiliaryOutput WHERE AuxiliaryOutput.Panel_ID = @Panel_ID ORDER BY AuxiliaryOutput.Number")
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(cmd, dt)
            End Using

            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @AuxiliaryOutput_ID ", con)
                    cmd.Parameters.Add((DAL.Common.CreateParameter("@AuxiliaryOutput_ID", DAL.DbDataType.UniqueIdentifier, 16)))
                    cmd.Parameters.Add((DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DAL.DbDataType.DateTime, 8)))
                    cmd.Parameters.Add((DAL.Common.CreateParameter("@ArmedStatus", DAL.DbDataType.Int, 4)))

                    con.Open()

                    For Each Row As DataRow In dt.Rows
                        cmd.Parameters("@AuxiliaryOutput_ID").Value = Row("ID")
                        cmd.Parameters("@ArmedStatusUpdateOn").Value = DateTime.UtcNow
                        cmd.Parameters("@ArmedStatus").Value = If(Mid(Answer, CInt(Row("Number")), 1) = "O", 1, 2)
                        cmd.ExecuteNonQuery()
                    Next

                    con.Close()

                End Using

            End Using

        Catch ex As Exception
            Throw ex
        Finally
            dt.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes each floor's ArmedStatus from the character at its Floor.Number in Answer. Floors are
    ''' found through BankFloors and Bank to this panel's ECU rows. The mapping is the reverse of
    ''' the auxiliary outputs: "O" gives 2 and anything else gives 1.
    ''' </summary>
    Public Shared Sub UpdateFloorStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim dt As New DataTable

        Try
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("SELECT Floor.ID, Floor.Number FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN Bank ON Bank.ID = BankFloors.Bank_ID INNER JOIN ECU " &
                                                              "ON ECU.Bank_ID = Bank.ID WHERE ECU.Panel_ID = @Panel_ID ORDER BY Floor.Number")
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(cmd, dt)
            End Using

            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Floor_ID ", con)
                    cmd.Parameters.Add((DAL.Common.CreateParameter("@Floor_ID", DAL.DbDataType.UniqueIdentifier, 16)))
                    cmd.Parameters.Add((DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DAL.DbDataType.DateTime, 8)))
                    cmd.Parameters.Add((DAL.Common.CreateParameter("@ArmedStatus", DAL.DbDataType.Int, 4)))

                    con.Open()

                    For Each Row As DataRow In dt.Rows
                        cmd.Parameters("@Floor_ID").Value = Row("ID")
                        cmd.Parameters("@ArmedStatusUpdateOn").Value = DateTime.UtcNow
                        cmd.Parameters("@ArmedStatus").Value = If(Mid(Answer, CInt(Row("Number")), 1) = "O", 2, 1)
                        cmd.ExecuteNonQuery()
                    Next

                    con.Close()

                End Using

            End Using

        Catch ex As Exception
            Throw ex
        Finally
            dt.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes TimeZoneStatus for every time zone of the panel's site from a PollTZStatus-style
    ''' string: the character at TimeZoneNumber gives Status 1 for "O" and 0 otherwise. Only rows
    ''' that already exist for the panel and time zone are changed; none are inserted.
    ''' </summary>
    Public Shared Sub UpdateTZStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim dt As New DataTable

        Try
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber, SiteTimeZones.TimeZone_ID FROM SiteTimeZones INNER JOIN Panel ON Panel.Site_ID = SiteTimeZones.Site_ID WHERE Panel.ID = @Panel_ID ")
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(cmd, dt)
            End Using

            Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE TimeZoneStatus SET Status = @Status WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID ", con)
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                ' This parameter is created with a source column name, but its value is set
                ' explicitly for each row below.
                cmd.Parameters.Add(DAL.Common.CreateParameter("@TimeZone_ID", DAL.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DAL.DbDataType.Int, 4, 0))

                ' The connection is opened through the command, which holds the same con created
                ' above.
                cmd.Connection.Open()
                For Each Row As DataRow In dt.Rows
                    cmd.Parameters("@TimeZone_ID").Value = Row("TimeZone_ID")
                    cmd.Parameters("@Status").Value = If(Mid(Answer, CInt(Row("TimeZoneNumber")), 1) = "O", 1, 0)
                    cmd.ExecuteNonQuery()
                Next

                cmd.Connection.Close()

            End Using
            End Using

        Catch ex As Exception
            Throw ex
        Finally
            dt.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Writes DeviceStatus for the panel's IOCB rows of the given Type, opening one connection per
    ''' row. Type 0 reads an output letter string. Type 1 combines an input digit string in Answer
    ''' with a PollSIStatus letter string in SIAnswer. Both strings are indexed by IOCB.Number.
    ''' </summary>
    Public Shared Sub UpdateIOCBStatus(ByVal Panel_ID As Guid, ByVal Answer As String, ByVal Type As Integer, Optional ByVal SIAnswer As String = Nothing)
        Dim dt As New DataTable
        Dim SQL As String

        Try
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("SELECT IOCB.ID, IOCB.Number FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = @Type ORDER BY IOCB.Number")
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DAL.DbDataType.Int, 4, Type))
                DAL.Common.FillDataTable(cmd, dt)
            End Using

            For Each Row As DataRow In dt.Rows

                SQL = ""
                ' Type 0: every letter sets Status 4. "A" and "F" give ArmedStatus 2 and "T" and
                ' "O" give 1; "A" and "T" carry reason 3, while "F" and "O" carry reason 2.
                If Type = 0 Then
                    Select Case Mid(Answer, CInt(Row("Number")), 1)
                        Case "A"
                            SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "T"
                            SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "F"
                            SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "O"
                            SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    End Select
                ElseIf Type = 1 Then
                    ' Type 1 first derives a device status from the input character: 0 gives 4, 1
                    ' gives 2, and anything else leaves 0.
                    Dim DevStatus As Integer = 0
                    Select Case Mid(Answer, CInt(Row("Number")), 1)
                        Case 0
                            DevStatus = 4
                        Case 1
                            DevStatus = 2
                    End Select

                    ' The SIAnswer letter then sets the armed fields. "B" and "D" override the
                    ' status with 1, while "X" and "A" keep the value from the input character.
                    ' Example: input "1" with "X" writes Status 2, ArmedStatus 2 and reason 3;
                    ' input "0" with "D" writes Status 1, ArmedStatus 1 and reason 2. Any other
                    ' letter writes ArmedStatus 0 and reason 0.
                    Select Case Mid(SIAnswer, CInt(Row("Number")), 1)
                        Case "B"
                            DevStatus = 1
                            SQL = "UPDATE DeviceStatus SET Status = '" & DevStatus & "', ArmedStatus = 2, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "X"
                            SQL = "UPDATE DeviceStatus SET Status = '" & DevStatus & "', ArmedStatus = 2, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "D"
                            DevStatus = 1
                            SQL = "UPDATE DeviceStatus SET Status = '" & DevStatus & "', ArmedStatus = 1, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID"
                        Case "A"
                            SQL = "UPDATE DeviceStatus SET Status = '" & DevStatus & "', ArmedStatus = 1, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "

                        Case Else
                            SQL = "UPDATE DeviceStatus SET Status = '" & DevStatus & "', ArmedStatus = 0, ArmedStatusReason = 0, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    End Select
                End If

                ' Each IOCB row opens and closes its own connection, unlike the other Update
                ' methods, which reuse one.
                Using con As Common.DbConnection = DAL.Common.GetNewConnection
                    Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQL, con)
                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@IOCB_ID", DAL.DbDataType.UniqueIdentifier, 16, Row("ID")))
                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DAL.DbDataType.DateTime, 8, DateTime.UtcNow))

                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()
                    End Using
                End Using
            Next

        Catch ex As Exception
            Throw ex
        Finally
            dt.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sets one time zone's status for the panel. For the CA150EVKX and CA150EVTX panel types it
    ''' then queues a message on the parent's matching message queue; other types only get the
    ''' database write.
    ''' </summary>
    Public Shared Sub UpdateTimeZoneStatus(ByVal thistimezone As Guid, ByVal thisstatus As Integer, ByVal p As Panel)
        Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE TimeZoneStatus SET TimeZoneStatus.Status = @Status WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID ", con)
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, p.ID))
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DAL.DbDataType.UniqueIdentifier, 16, thistimezone))
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DAL.DbDataType.Int, 4, thisstatus))

                con.Open()
                cmd.ExecuteNonQuery()
                con.Close()
            End Using
        End Using

        If p.Type = JallaTra.Enums.PanelType.CA150EVKX Then
            ' CA150EVKX gets the result of Specific_Mask for the panel in the Connected state;
            ' CA150EVTX gets the serialised form of a configuration command built from the panel.
            p.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(p, JallaTra.Enums.State.Connected))
        ElseIf p.Type = JallaTra.Enums.PanelType.CA150EVTX Then
            p.Parent.AddToTKEMsgQueue(New TKEESConfigurationCommand(p).XSerialize())
        End If
    End Sub

    ''' <summary>
    ''' Answer holds two comma-separated counts: the first is written to DefaultArmedStatus and the
    ''' second to TroubleStatus of the panel's DeviceStatus row. Example: "120,7" stores 120 and 7.
    ''' An answer without a comma has no second element, so TmpCount(1) cannot be read.
    ''' </summary>
    Public Shared Sub UpdatePanelCardCount(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim TmpCount() As String = Split(Answer, ",")

        Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET DefaultArmedStatus = @ActiveCredentials, TroubleStatus = @InactiveCredentials " &
                                                              "WHERE Device_ID = @Device_ID ", con)
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ActiveCredentials", DAL.DbDataType.Int, 4, TmpCount(0)))
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@InactiveCredentials", DAL.DbDataType.Int, 4, TmpCount(1)))
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))

                con.Open()
                cmd.ExecuteNonQuery()
                con.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Answer holds two comma-separated numbers; if either is 128 or more the panel's ArmedStatus
    ''' becomes 2, otherwise 3. Example: "0,130" gives 2 and "5,10" gives 3. Both parts must convert
    ''' to numbers.
    ''' </summary>
    Public Shared Sub UpdateLockDownStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim TmpCount() As String = Split(Answer, ",")
        Dim SQLStr As String
        If CDbl(TmpCount(0)) >= 128 Or CDbl(TmpCount(1)) >= 128 Then
            SQLStr = "UPDATE DeviceStatus SET ArmedStatus = 2 WHERE Device_ID = @Panel_ID "
        Else
            SQLStr = "UPDATE DeviceStatus SET ArmedStatus = 3 WHERE Device_ID = @Panel_ID "
        End If

        Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQLStr, con)
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))

                con.Open()
                cmd.ExecuteNonQuery()
                con.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Writes each reader's Status from a reader-access string. Answer is trimmed first to drop
    ''' padding, then readers in number order take one character each by row position. A position
    ''' past the end of the trimmed string reads as empty and leaves that reader untouched.
    ''' </summary>
    Public Shared Sub UpdateReaderMode(ByVal Panel_ID As Guid, ByVal Answer As String)
        Answer = Answer.Trim()
        Dim R As Integer
        Dim dt As New DataTable

        Try
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("SELECT Reader.ID, Reader.Number FROM Reader WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number")
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(cmd, dt)
            End Using

            R = 1
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET Status = @Status, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Reader_ID ", con)
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@Reader_ID", DAL.DbDataType.UniqueIdentifier, 16))
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DAL.DbDataType.DateTime, 8))
                    cmd.Parameters.Add(DAL.Common.CreateParameter("@Status", DAL.DbDataType.Int, 4))

                    con.Open()

                    For Each Row As DataRow In dt.Rows
                        If Mid(Answer, R, 1) <> "" Then
                            cmd.Parameters("@Reader_ID").Value = Row("ID")
                            cmd.Parameters("@ArmedStatusUpdateOn").Value = DateTime.UtcNow
                            ' The digit character itself is written as the Status value.
                            cmd.Parameters("@Status").Value = Mid(Answer, R, 1)
                            cmd.ExecuteNonQuery()
                        End If
                        ' R advances for every row, whether written or not, so positions stay
                        ' aligned with row order.
                        R += 1
                    Next

                    con.Close()

                End Using

            End Using

        Catch ex As Exception
            Throw ex
        Finally
            dt.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Prepares a full status refresh for one panel. It sets ArmedStatusReason to 5 on the kinds of
    ''' devices whose status packages it then queues through CreatePackage, and both the device
    ''' kinds and the packages depend on ACUType. PackageData and teminfo are passed to every call.
    ''' </summary>
    Public Shared Sub GetAllDeviceStatus(ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ByVal ACUType As Enums.PanelType)
        Dim PackageData As String = ""
        Dim teminfo As String = Nothing
        Dim SQL As String = Nothing

        ' The comparison uses the enum's numeric value, so every panel type whose value is 3 or
        ' less takes this branch.
        If ACUType <= 3 Then
            Using con As Common.DbConnection = DAL.Common.GetNewConnection

                ' All three resets share one connection and one command; only CommandText changes,
                ' so the @Panel_ID parameter added once applies to each.
                con.Open()
                SQL = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID WHERE Door.Panel_ID = @Panel_ID "
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQL, con)
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                    cmd.ExecuteNonQuery()

                    SQL = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Input ON Input.ID = DeviceStatus.Device_ID WHERE Input.Panel_ID = @Panel_ID "
                    cmd.CommandText = SQL
                    cmd.ExecuteNonQuery()

                    SQL = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN AuxiliaryOutput ON AuxiliaryOutput.ID = DeviceStatus.Device_ID WHERE AuxiliaryOutput.Panel_ID = @Panel_ID "
                    cmd.CommandText = SQL
                    cmd.ExecuteNonQuery()
                End Using

                con.Close()
            End Using
            ' The fourth argument of each call equals the number of bytes the matching Poll reader
            ' uses: 8 for PollDoorStatus, and 2 for auxiliary outputs, whose CA8000 and CA4000
            ' layouts read two bytes.
            PackagesComm.CreatePackage(Enums.PackageType.DOOR_STATUS, CStr(769), 0, 8, PackageData, teminfo, Panel_ID, Site_ID)

            PackagesComm.CreatePackage(Enums.PackageType.AI_STATUS, CStr(4624), 0, 8, PackageData, teminfo, Panel_ID, Site_ID)
            PackagesComm.CreatePackage(Enums.PackageType.READERACCESS_STATUS, CStr(160), 0, 4, PackageData, teminfo, Panel_ID, Site_ID)
            PackagesComm.CreatePackage(Enums.PackageType.AUXOUTPUT_STATUS, CStr(1712), 0, 2, PackageData, teminfo, Panel_ID, Site_ID)

            ' CA8000 and CA4000 also get the IOCB reset and the IO and sounder requests.
            If ACUType = JallaTra.Enums.PanelType.CA8000 OrElse ACUType = JallaTra.Enums.PanelType.CA4000 Then
                'Reset the Reason (DIP related)
                SQL = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN IOCB ON IOCB.ID = DeviceStatus.Device_ID WHERE IOCB.Panel_ID = @Panel_ID "
                Using con As Common.DbConnection = DAL.Common.GetNewConnection
                    Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQL, con)
                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))

                        con.Open()
                        cmd.ExecuteNonQuery()
                        con.Close()
                    End Using
                End Using

                ' 64 equals the byte positions PollIOCBOutputStatus reads, and 8 input bytes
                ' expand to 64 bits in PollIOCBInputStatus.
                PackagesComm.CreatePackage(Enums.PackageType.IOCBOUTPUT_STATUS, CStr(9632), 0, 64, PackageData, teminfo, Panel_ID, Site_ID)
                PackagesComm.CreatePackage(Enums.PackageType.IOCBINPUT_STATUS, CStr(6848), 0, 8, PackageData, teminfo, Panel_ID, Site_ID)
            End If

        ElseIf ACUType = JallaTra.Enums.PanelType.EC1000 OrElse ACUType = JallaTra.Enums.PanelType.EC2000 Then
            ' EC1000 and EC2000 reset their floors, reached through BankFloors and the panel's ECU
            ' rows, instead of doors and inputs.
            SQL = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Floor ON Floor.ID = DeviceStatus.Device_ID INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID " &
                  "INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = @Panel_ID"
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQL, con)
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))

                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()
                End Using
            End Using

            ' 5 equals the five bytes the EC1000 and EC2000 case of PollAuxOutputStatus reads.
            PackagesComm.CreatePackage(Enums.PackageType.AUXOUTPUT_STATUS, CStr(918), 0, 5, PackageData, teminfo, Panel_ID, Site_ID)

        ElseIf ACUType = JallaTra.Enums.PanelType.CA8WLS OrElse ACUType = JallaTra.Enums.PanelType.CA150WLN Then
            ' CA8WLS and CA150WLN reset and request doors only.
            SQL = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID WHERE Door.Panel_ID = @Panel_ID "
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As Common.DbCommand = DAL.Common.GetNewCommand(SQL, con)
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                    con.Open()
                    cmd.ExecuteNonQuery()
                    con.Close()
                End Using
            End Using
            PackagesComm.CreatePackage(Enums.PackageType.DOOR_STATUS, CStr(769), 0, 8, PackageData, teminfo, Panel_ID, Site_ID)

        End If

        ' The time-zone request is independent of the branches above: panel types with a numeric
        ' value of 5 or less, CA8WLS, CA150WLN and SDAC all get it. Its count of 32 equals the
        ' bytes PollTZStatus expands.
        If ACUType <= 5 OrElse ACUType = JallaTra.Enums.PanelType.CA8WLS OrElse ACUType = JallaTra.Enums.PanelType.CA150WLN OrElse ACUType = JallaTra.Enums.PanelType.SDAC Then
            PackagesComm.CreatePackage(Enums.PackageType.TZ_STATUS, CStr(512), 2, 32, PackageData, teminfo, Panel_ID, Site_ID)
        End If
    End Sub

    ''' <summary>
    ''' Updates any mix of DeviceStatus columns for one device in a single statement. An argument
    ''' left at -1 leaves its column out, so -1 itself can never be stored. Setting ArmedStatus also
    ''' stamps ArmedStatusUpdateOn with the current UTC time, and NullTimedUnlock clears
    ''' TimedUnlock. At least one column must be requested, or the statement has no assignments.
    ''' </summary>
    Public Shared Sub UpdateDeviceStatus(ByVal Device_ID As Guid, Optional ByVal Status As Integer = -1, Optional ByVal TroubleStatus As Integer = -1, Optional ByVal AmaredStatus As Integer = -1, Optional ByVal ArmedStatusReason As Integer = -1, Optional NullTimedUnlock As Boolean = False)

        Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using cmd As Common.DbCommand = DAL.Common.GetNewCommand()
                cmd.Connection = con

                ' Each chosen column adds its parameter and an assignment ending in a comma; the
                ' last comma is removed once all are added.
                Dim SQLStr = "UPDATE DeviceStatus SET  "
                If Status <> -1 Then
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DAL.DbDataType.Int, 4, Status))
                    SQLStr &= " Status = @Status,"
                End If
                If TroubleStatus <> -1 Then
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TroubleStatus", DAL.DbDataType.Int, 4, TroubleStatus))
                    SQLStr &= " TroubleStatus = @TroubleStatus,"
                End If
                If AmaredStatus <> -1 Then
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatus", DAL.DbDataType.Int, 4, AmaredStatus))
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DAL.DbDataType.DateTime, 8, DateTime.UtcNow))
                    SQLStr &= " ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn,"
                End If
                If ArmedStatusReason <> -1 Then
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusReason", DAL.DbDataType.Int, 4, ArmedStatusReason))
                    SQLStr &= " ArmedStatusReason = @ArmedStatusReason,"
                End If
                If NullTimedUnlock Then
                    SQLStr &= " TimedUnlock = NULL,"
                End If
                ' Removes the last character, the comma after the final assignment. Example:
                ' Status 2 and ArmedStatusReason 5 give "SET Status = @Status, ArmedStatusReason =
                ' @ArmedStatusReason WHERE Device_ID = @Device_ID".
                SQLStr = SQLStr.Remove(SQLStr.Length - 1, 1)
                SQLStr &= " WHERE Device_ID = @Device_ID "
                cmd.CommandText = SQLStr
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DAL.DbDataType.UniqueIdentifier, 16, Device_ID))

                con.Open()
                cmd.ExecuteNonQuery()
                con.Close()

            End Using
        End Using
    End Sub

End Class
