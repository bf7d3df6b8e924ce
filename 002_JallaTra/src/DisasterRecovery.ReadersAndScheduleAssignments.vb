' Rebuilds the database's record of a panel's reader, input, output and door settings from values
' polled out of the panel's memory. Each method logs a started entry, calls PollEpromStatus for
' one or more address ranges, and then logs a completed or failed entry depending on the poll
' result. On success it walks the returned string byte by byte and turns each byte into row
' updates or inserts. The schedule assignment methods share one convention: byte 0 and byte 255
' each write a fixed time zone ID, and any other number is looked up in SiteTimeZones, falling
' back to the caller's default time zone. Every method opens its own connections and finds
' existing rows by panel and number.
Imports System.Data.Common
Imports JallaTra.DAL


Partial Class DisasterRecovery
    ''' <summary>
    ''' Restores Present3 settings for a panel's readers. It polls four memory ranges and clears the
    ''' existing Present3 group, time zone and intrusion partition rows for all the panel's readers.
    ''' Then, for each reader numbered 1 to Readers, it sets the Present3 mode and re-inserts time
    ''' zone and group links.
    ''' </summary>
    Private Shared Sub DRP3(ByVal Panel_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Site_ID As Guid)
        Dim Present3Modes As String = Nothing
        Dim Present3Respond As String = Nothing
        Dim Present3Types As String = New String("0", 8)
        ' The zero-filled buffers match the byte counts requested from the poll below: 8 for the
        ' modes and 32 for each group range.
        Dim P3Modes As String = New String(ChrW("0"), 8)
        Dim P3Groups1 As String = New String(ChrW("0"), 32)
        Dim P3Groups2 As String = New String(ChrW("0"), 32)
        Dim P3_ID As Guid
        ' Mode is declared outside the reader loop, so a mode byte above 4 leaves it at the
        ' previous reader's value, or at 0 for the first reader.
        Dim Mode As Integer

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Present3")

        'Present3 Types (Present or Free)
        Dim PollSuccess As Boolean = PollEpromStatus(SerialNumber, Present3Respond, &H435, 1, 0, Present3Modes)
        ' Only the first character of the polled string is used. Its byte value is turned into a
        ' bit string whose characters are tested once per reader inside the loop.
        Present3Types = calcdec2bin(AscB(Present3Modes))

        'Present3 Modes (Lockdown, free etc)
        PollSuccess = PollEpromStatus(SerialNumber, Present3Respond, &H437, 8, 0, P3Modes)

        'Present3 Groups
        PollSuccess = PollEpromStatus(SerialNumber, Present3Respond, &H350, 32, 2, P3Groups1)

        ' PollSuccess is reassigned by every poll, so whether the per-reader restore runs depends
        ' only on this last read of the second group range.
        PollSuccess = PollEpromStatus(SerialNumber, Present3Respond, &H370, 32, 2, P3Groups2)

        ' Collects every Present3_ID of the panel's readers first, so that all their dependent
        ' rows are deleted before any of them are re-created.
        Dim P3IDs As List(Of Guid) = New List(Of Guid)
        Using readerConnection = GetNewConnection(), readerCommand = GetNewCommand("SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID ", readerConnection)
            readerCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            readerConnection.Open()
            Using reader = readerCommand.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read
                        P3IDs.Add(reader("Present3_ID"))
                    End While
                End If
            End Using
            readerConnection.Close()
        End Using
        'DRP3 is a seperate proc called on its own by e.g. RetrievePanelData however we need to first clear the enteries related to the old Present3_ID's; the code below achieves this
        Using DeleteConnection = GetNewConnection
            ' These deletes run whether or not the polls succeeded, so after a failed poll the
            ' readers are left with no group, time zone or partition rows. Intrusion partition
            ' rows are cleared here, but nothing in this method re-inserts them.
            DeleteConnection.Open()
            For Each p3ID In P3IDs
                Dim deleteGroupsCommand As DbCommand = GetNewCommand("DELETE FROM Present3Groups WHERE Present3_ID = @P3_ID", DeleteConnection)
                deleteGroupsCommand.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, p3ID))
                deleteGroupsCommand.ExecuteNonQuery()
                Dim deleteTimeZonesCommand As DbCommand = GetNewCommand("DELETE FROM Present3TimeZones WHERE Present3_ID = @P3_ID", DeleteConnection)
                deleteTimeZonesCommand.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, p3ID))
                deleteTimeZonesCommand.ExecuteNonQuery()
                Dim deletePartitionsCommand As DbCommand = GetNewCommand("DELETE FROM Present3IntrusionPartitions WHERE Present3_ID = @P3_ID", DeleteConnection)
                deletePartitionsCommand.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, p3ID))
                deletePartitionsCommand.ExecuteNonQuery()
            Next
        End Using

        If PollSuccess Then

            ' Each iteration looks up the Present3_ID of reader number x on this panel. If no
            ' Reader row has that number, P3_ID keeps the previous reader's value.
            For x As Integer = 1 To Readers
                Using readerConnection = GetNewConnection(), readerCommand = GetNewCommand("SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number ", readerConnection)
                    readerCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    readerCommand.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, x))
                    readerConnection.Open()
                    Using reader = readerCommand.ExecuteReader()
                        If reader.HasRows() Then
                            reader.Read()
                            P3_ID = reader("Present3_ID")
                        End If
                    End Using
                    readerConnection.Close()
                End Using

                ' Reader x tests character 9 - x of the type bits, so reader 1 reads position 8
                ' and reader 8 reads position 1; both arms of the If give 8 for reader 1. A "1"
                ' restores mode, schedules and groups, and anything else sets Mode 0.
                If Mid(Present3Types, If(x = 1, 8, 9 - x), 1) = "1" Then
                    ' Reader x's mode is byte x of P3Modes. CByte("0") converts the text to the
                    ' number 0, so the tests compare raw byte values 0 to 4: byte 0 becomes Mode
                    ' 1, 1 becomes 3, 2 stays 2, 3 becomes 4 and 4 becomes 5.
                    Dim ModeByte As Byte = AscB(Mid(P3Modes, x, 1))
                    If ModeByte = CByte("0") Then
                        Mode = 1
                    ElseIf ModeByte = CByte("1") Then
                        Mode = 3
                    ElseIf ModeByte = CByte("2") Then
                        Mode = 2
                    ElseIf ModeByte = CByte("3") Then
                        Mode = 4
                    ElseIf ModeByte = CByte("4") Then
                        Mode = 5
                    End If

                    Using connection As DbConnection = GetNewConnection, command As DbCommand = GetNewCommand("Update Present3 Set Mode = @Mode WHERE ID = @P3_ID ", connection)
                        command.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                        command.Parameters.Add(CreateParameterWithValue("@Mode", DbDataType.Int, 4, Mode))
                        connection.Open()
                        command.ExecuteNonQuery()
                        connection.Close()
                    End Using

                    Dim P3L As List(Of Guid) = New List(Of Guid)

                    ' Mode 1, which comes from a raw byte of 0, skips the schedule lookup. P3L
                    ' then stays empty and no Present3TimeZones rows are inserted for that reader.
                    If Mode <> 1 Then
                        Dim schedules As List(Of String) = New List(Of String)
                        ' Reader x owns four consecutive bytes of P3Groups2, at positions 4x-3 to
                        ' 4x, so reader 2 reads positions 5 to 8. Each byte value is stored as
                        ' decimal text, for example byte 12 becomes "12", and a zero byte is
                        ' skipped.
                        For k As Integer = 1 To 4
                            schedules.Add(AscB(Mid(P3Groups2, ((x * 4) - 4) + k, 1)))
                        Next

                        For Each sch In schedules
                            If sch <> "0" Then
                                ' Resolves a time zone number to a TimeZone ID through the panel's
                                ' site, ignoring deleted time zones. Only the first matching row
                                ' is used, and a number with no match adds nothing to P3L.
                                Using ScheduleConnection = GetNewConnection(), ScheduleCommand = GetNewCommand("SELECT [TimeZone].ID FROM [TimeZone] WITH (NOLOCK) INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID  INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID  WHERE Panel.ID = @Panel_ID AND [TimeZone].Deleted = 0 AND SiteTimeZones.TimeZoneNumber = @TZ_Num ", ScheduleConnection)
                                    ScheduleCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                    ScheduleCommand.Parameters.Add(CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(sch)))
                                    ScheduleConnection.Open()
                                    Using DR = ScheduleCommand.ExecuteReader()
                                        If DR.HasRows Then
                                            DR.Read()
                                            P3L.Add(DR("ID"))
                                        End If
                                    End Using
                                    ScheduleConnection.Close()
                                End Using
                            End If
                        Next
                    End If

                    Using Transaction_Connection As DbConnection = GetNewConnection
                        Transaction_Connection.Open()
                        ' The insert names no columns, so the values go in the table's column
                        ' order: the Present3 ID, then the time zone ID. The command is built
                        ' once, and only @sch_ID changes per schedule.
                        Using P3Connection = GetNewCommand("INSERT INTO Present3TimeZones VALUES (@P3_ID, @sch_ID)", Transaction_Connection)
                            P3Connection.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            P3Connection.Parameters.Add(CreateParameter("@sch_ID", DbDataType.UniqueIdentifier, 16))

                            For Each Schedule In P3L
                                P3Connection.Parameters("@sch_ID").Value = Schedule
                                P3Connection.ExecuteNonQuery()
                            Next
                        End Using

                        ' The group ID comes from a subquery on the site's groups by number; if no
                        ' group has that number, the subquery yields NULL for that column. @Number
                        ' and @Flag are set before each insert below.
                        Using GroupCommand = GetNewCommand("INSERT INTO Present3Groups VALUES (@P3_ID, (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID AND [Group].Number = @Number) ,@Flag)", Transaction_Connection)
                            GroupCommand.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            GroupCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            GroupCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4))
                            GroupCommand.Parameters.Add(CreateParameter("@Flag", DbDataType.Int, 4))

                            ' Reader x's four bytes in P3Groups1 hold two pairs. Bytes 4x-3 and
                            ' 4x-2 are inserted with flag 0, and bytes 4x-1 and 4x with flag 1.
                            Dim P31St As Integer = AscB(Mid(P3Groups1, ((x * 4) - 4) + 1, 1))
                            Dim P32nd As Integer = AscB(Mid(P3Groups1, ((x * 4) - 4) + 2, 1))

                            ' A pair is used only when both numbers are nonzero and the first is
                            ' not larger. Then the first number is inserted, and the second as
                            ' well if it differs. Only the two end numbers get rows, not the
                            ' numbers between them: bytes 3 and 7 give groups 3 and 7, bytes 5 and
                            ' 5 give only group 5, and bytes 7 and 3 give none.
                            If (P31St <= P32nd) AndAlso (P31St <> 0) AndAlso (P32nd <> 0) Then
                                GroupCommand.Parameters("@Flag").Value = 0
                                GroupCommand.Parameters("@Number").Value = P31St
                                GroupCommand.ExecuteNonQuery()
                                If P31St <> P32nd Then
                                    GroupCommand.Parameters("@Number").Value = P32nd
                                    GroupCommand.ExecuteNonQuery()
                                End If
                            End If

                            Dim P33rd As Integer = AscB(Mid(P3Groups1, ((x * 4) - 4) + 3, 1))
                            Dim P34th As Integer = AscB(Mid(P3Groups1, ((x * 4) - 4) + 4, 1))

                            ' The second pair follows the same rule as the first, with the flag
                            ' set to 1.
                            If (P33rd <= P34th) AndAlso (P33rd <> 0) AndAlso (P34th <> 0) Then
                                GroupCommand.Parameters("@Flag").Value = 1
                                GroupCommand.Parameters("@Number").Value = P33rd
                                GroupCommand.ExecuteNonQuery()
                                If P33rd <> P34th Then
                                    GroupCommand.Parameters("@Number").Value = P34th
                                    GroupCommand.ExecuteNonQuery()
                                End If
                            End If
                        End Using
                        Transaction_Connection.Close()
                    End Using
                Else
                    ' A reader whose type bit is not "1" gets Mode 0. Because of the earlier
                    ' deletes, it is also left with no schedule or group rows.
                    Using connection As DbConnection = GetNewConnection, command As DbCommand = GetNewCommand("Update Present3 Set Mode = 0 WHERE ID = @P3_ID", connection)
                        command.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                        connection.Open()
                        command.ExecuteNonQuery()
                        connection.Close()
                    End Using
                End If
            Next

            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Present3")
        Else
            ' Reaching this branch means the final group poll failed; the deletes above have
            ' already run by this point.
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Present3")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the first-person-in links for a panel from a 255-byte poll. Each byte position is a
    ''' site time zone number, and each set bit in that byte names a reader.
    ''' </summary>
    Private Shared Sub DRFPI(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String)
        Dim strFPI As String = Nothing
        Dim Response As String = Nothing

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve First Person In")

        If PollEpromStatus(SerialNumber, Response, &H400, &HFF, 2, strFPI) Then

            ' Existing first-person-in rows for the panel's readers are deleted only after a
            ' successful poll, and are then re-created from the polled bytes.
            Using SQLC = GetNewConnection, _
                comm = GetNewCommand("DELETE FROM FirstPersonIn FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID WHERE Reader.Panel_ID = @Panel_ID ", SQLC)

                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                SQLC.Open()
                comm.ExecuteNonQuery()
                SQLC.Close()
            End Using

            ' Both IDs come from subqueries: the reader by panel and number, and the time zone by
            ' site and number. An unmatched number inserts NULL for that column.
            Using SQLC = GetNewConnection, _
                comm = GetNewCommand("INSERT INTO FirstPersonIn (Reader_ID, TimeZone_ID) VALUES ( (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Counter), (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num))", SQLC)

                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                comm.Parameters.Add(CreateParameter("@TZ_Num", DbDataType.Int, 4))
                comm.Parameters.Add(CreateParameter("@Counter", DbDataType.Int, 4))
                SQLC.Open()

                ' Position i in the polled string is the time zone number, so a nonzero byte at
                ' position 3 links site time zone 3 to the readers whose bits are set; zero bytes
                ' are skipped.
                For i As Integer = 1 To 255
                    If Asc(Mid(strFPI, i, 1)) <> 0 Then
                        comm.Parameters("@TZ_Num").Value = i
                        Dim FPI_Temp As String = calcdec2bin(Asc(Mid(strFPI, i, 1)))
                        ' Counter starts at 8 and drops once per character, so the first character
                        ' of the bit string maps to reader 8 and the eighth to reader 1. For a bit
                        ' string of "00000101", rows are inserted for readers 3 and 1.
                        Dim Counter As Integer = 8
                        For Each bit In FPI_Temp
                            If bit = "1" Then
                                comm.Parameters("@Counter").Value = Counter
                                comm.ExecuteNonQuery()
                            End If
                            Counter -= 1
                        Next
                    End If
                Next
                SQLC.Close()
            End Using

            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve First Person In")
        Else
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve First Person In")
        End If

    End Sub

    ''' <summary>
    ''' Updates inputs 1 to Inputs on the panel with a time zone and a mode. Input i uses byte i of
    ''' the schedule poll and byte i of the mode poll, and nothing is written unless both polls
    ''' succeed.
    ''' </summary>
    Private Shared Sub DRScheduleAssignmentInputs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Inputs As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim strSchedules As String = Nothing
        Dim strScheduleMode As String = Nothing
        Dim Response As String = Nothing

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Input Schedule Assignment")

        Dim SchedulesOK As Boolean = PollEpromStatus(SerialNumber, Response, &H420, Inputs, 0, strSchedules)
        Dim ModesOK As Boolean = PollEpromStatus(SerialNumber, Response, &H4A0, Inputs, 0, strScheduleMode)
        ' Both polls have already run before this test, so each read is attempted even when the
        ' other fails. The non-short-circuit And makes no difference here.
        If SchedulesOK And ModesOK Then
            Dim SQLC As DbConnection = GetNewConnection()
            SQLC.Open()
            For i As Integer = 1 To Inputs
                Dim AssignInputMode As Integer
                ' Only a raw mode byte of 2 gives mode 1; a byte of 1 and every other value give
                ' 0.
                Dim AssignInputModeByte As Byte = AscB(Mid(strScheduleMode, i, 1))
                If AssignInputModeByte = CByte("2") Then
                    AssignInputMode = 1 'Held Open
                ElseIf AssignInputModeByte = CByte("1") Then
                    AssignInputMode = 0 'Normal
                Else
                    AssignInputMode = 0
                End If
                ' The time zone expression is chosen per input. Byte 0 and byte 255 each write a
                ' fixed literal ID, and any other byte becomes a subquery. The subquery returns
                ' the site's TimeZone_ID for that number when SiteTimeZones has a matching row,
                ' and @Default_TimeZone_ID otherwise, so a missing number never writes NULL. For
                ' example, byte 5 with no site time zone 5 writes the default.
                Dim comm As DbCommand = GetNewCommand("UPDATE Input SET TimeZone_ID = " & _
                    If(AscB(Mid(strSchedules, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'", _
                    If(AscB(Mid(strSchedules, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E'", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                    ", Mode = @Mode WHERE Panel_ID = @Panel_ID AND Number = @Number", SQLC)
                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                ' @TZ_Num and @Default_TimeZone_ID are added even when a literal ID is chosen;
                ' that SQL simply does not reference them.
                comm.Parameters.Add(CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(strSchedules, i, 1)))))
                comm.Parameters.Add(CreateParameterWithValue("@Mode", DbDataType.Int, 4, AssignInputMode))
                comm.Parameters.Add(CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                comm.ExecuteNonQuery()
            Next
            SQLC.Close()
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Input Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Input Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same schedule mapping as the inputs, but with no mode. It polls a fixed 16 bytes
    ''' and updates outputs 1 to AuxOutputs from bytes 1 onward.
    ''' </summary>
    Private Shared Sub DRScheduleAssignmentAuxOutputs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal AuxOutputs As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim strSchedules As String = Nothing
        Dim Response As String = Nothing

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")

        If PollEpromStatus(SerialNumber, Response, &H551, 16, 0, strSchedules) Then
            Dim SQLC As DbConnection = GetNewConnection()
            SQLC.Open()
            For i As Integer = 1 To AuxOutputs
                ' Each literal branch ends in a space because the next fragment starts with WHERE
                ' and has none of its own. The subquery branch also ends in a space.
                Dim comm As DbCommand = GetNewCommand("UPDATE AuxiliaryOutput SET TimeZone_ID = " & _
                If(AscB(Mid(strSchedules, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", _
                If(AscB(Mid(strSchedules, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                "WHERE Panel_ID = @Panel_ID AND Number = @Number", SQLC)
                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                comm.Parameters.Add(CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(strSchedules, i, 1)))))
                comm.Parameters.Add(CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                comm.ExecuteNonQuery()
            Next
            SQLC.Close()
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Polls 9 bytes: the first is a bit field of shunt-only flags and the rest are door schedules,
    ''' so door i's schedule is byte i + 1. Unlike the other methods, this one logs its started
    ''' entry after the poll.
    ''' </summary>
    Private Shared Sub DRScheduleAssignmentDoors(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Doors As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim strSchedules As String = Nothing
        Dim Response As String = Nothing

        Dim PollSuccess As Boolean = PollEpromStatus(SerialNumber, Response, &H390, 9, 0, strSchedules)
        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Schedule Assignment")
        If PollSuccess Then
            ' The first byte is turned into a bit string that is read from the end. Counter starts
            ' at 8, so door 1 takes character 8 and door 2 takes character 7.
            Dim strModeBits As String = calcdec2bin(AscB(Mid(strSchedules, 1, 1)))
            Dim SQLC As DbConnection = GetNewConnection()
            SQLC.Open()
            Dim Counter As Integer = 8
            For i As Integer = 1 To Doors
                Dim comm As DbCommand = GetNewCommand("UPDATE Door SET TimeZone_ID = " & _
                    If(AscB(Mid(strSchedules, i + 1, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'", _
                    If(AscB(Mid(strSchedules, i + 1, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E'", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                     ", ShuntOnly = @ShuntOnly WHERE Panel_ID = @Panel_ID AND Number = @Number", SQLC)
                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                comm.Parameters.Add(CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(strSchedules, i + 1, 1)))))
                ' CInt of the selected bit character stores ShuntOnly as 0 or 1.
                comm.Parameters.Add(CreateParameterWithValue("@ShuntOnly", DbDataType.Int, 4, CInt(Mid(strModeBits, Counter, 1))))
                comm.Parameters.Add(CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                comm.ExecuteNonQuery()
                Counter -= 1
            Next
            SQLC.Close()
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Polls 8 schedule bytes and 16 mode bytes. Reader i's schedule is byte i, its on-mode is byte
    ''' i and its off-mode is byte i + 8, so reader 3 uses mode bytes 3 and 11.
    ''' </summary>
    Private Shared Sub DRScheduleAssignmentReaders(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim strSchedules As String = Nothing
        Dim strModes As String = Nothing
        Dim Response As String = Nothing

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Reader Schedule Assignment")

        Dim SchedulesOK As Boolean = PollEpromStatus(SerialNumber, Response, &H1230, 8, 0, strSchedules)
        Dim ModesOK As Boolean = PollEpromStatus(SerialNumber, Response, &H1200, &H10, 0, strModes)
        If SchedulesOK And ModesOK Then
            Dim SQLC As DbConnection = GetNewConnection()
            SQLC.Open()
            For i As Integer = 1 To Readers
                Dim comm As DbCommand = GetNewCommand("UPDATE Reader SET TimeZone_ID = " & _
                    If(AscB(Mid(strSchedules, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'", _
                    If(AscB(Mid(strSchedules, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E'", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                  ", TimeZoneOnMode = @TimeZoneOnMode, TimeZoneOffMode = @TimeZoneOffMode WHERE Panel_ID = @Panel_ID AND Number = @Number", SQLC)
                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                comm.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                comm.Parameters.Add(CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(strSchedules, i, 1)))))
                ' The stored modes are the raw bytes minus one, so a byte of 1 stores 0 and a byte
                ' of 0 stores -1.
                comm.Parameters.Add(CreateParameterWithValue("@TimeZoneOnMode", DbDataType.Int, 4, AscB(Mid(strModes, i, 1)) - 1))
                comm.Parameters.Add(CreateParameterWithValue("@TimeZoneOffMode", DbDataType.Int, 4, AscB(Mid(strModes, i + 8, 1)) - 1))
                comm.Parameters.Add(CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                comm.ExecuteNonQuery()
            Next
            SQLC.Close()
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        End If
    End Sub

End Class
