' Rebuilds a site's holiday records in the database from reply data that PollEpromStatus reads
' from a controller identified by SerialNumber. Each routine logs a start entry and polls its own
' address. If the poll fails, it logs a failure and returns without touching the database.
' Otherwise the reply is walked in fixed-size records, and each byte is decoded through
' DecimalDoubleToHex. Every record becomes one Holiday row plus one SiteHolidays row that ties it
' to the site through a freshly generated Guid. DRHolidays first soft-deletes the site's existing
' holidays and reads single-day records, while DRBlockHolidays reads date-range records and only
' adds rows.
Imports System.Data.Common

Partial Class DisasterRecovery
    Private Shared Sub DRHolidays(ByVal Site_ID As Guid, ByVal SerialNumber As String)
        ' --------------------------------------------------------------
        ' Retrieve Holidays from Aurora Vending Controller
        ' --------------------------------------------------------------
        Dim strReply As String = Nothing
        Dim strCmd As String = Nothing

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Holidays")

        ' strReply receives the reply here; on a False return nothing below runs, so the site's
        ' existing holidays stay as they are.
        If Not PollEpromStatus(SerialNumber, strCmd, &H1F00, &H100, 2, strReply) Then
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Holidays")
            Exit Sub
        End If

        Dim intHolidayday As Integer
        Dim intHolidaymonth As Integer
        Dim intHolidayyear As Integer
        Dim intHolidaytype As Integer
        Dim intRecurrencemode As Integer
        Dim intCount As Integer

        Using TS As DbConnection = DAL.Common.GetNewConnection()
            ' This runs once, before any record is parsed, and flags every holiday linked to the
            ' site; rows inserted afterwards carry Deleted = 0, so only the newly read holidays
            ' remain active.
            Using CMD As DbCommand = DAL.Common.GetNewCommand("UPDATE Holiday SET Holiday.Deleted = 1 FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID  WHERE SiteHolidays.Site_ID = @Site_ID", TS)
                CMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                TS.Open()
                CMD.ExecuteNonQuery()
                TS.Close()
            End Using
        End Using

        intCount = 1
        ' Each record is 4 characters: day, month, year, type. Mid returns an empty string for
        ' positions past the end of the reply, which matters when the length is not a multiple of
        ' 4.
        For intLoop As Integer = 1 To Len(strReply) Step 4

            ' An empty result from DecimalDoubleToHex counts as day 0; otherwise the byte is read
            ' like the year, so &H25 gives day 25.
            If DecimalDoubleToHex(AscB(Mid(strReply, intLoop, 1))) = "" Then
                intHolidayday = 0
            Else
                intHolidayday = DecimalDoubleToHex(AscB(Mid(strReply, intLoop, 1)))
            End If

            If DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 1, 1))) = "" Then
                intHolidaymonth = 0
            Else
                intHolidaymonth = DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 1, 1)))
            End If

            ' An empty year marks an annually recurring holiday; it is stored under the current
            ' local year because HolidayDate needs a full date.
            If DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 2, 1))) = "" Then
                intRecurrencemode = 1   ' Annual reccurence
                intHolidayyear = Date.Now.Year
            Else
                intRecurrencemode = 0
                ' The year is hex-coded like the day and month, so byte &H24 gives 2024.
                intHolidayyear = 2000 + DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 2, 1)))
            End If

            ' The type byte is not hex-decoded: its raw value less one is stored, so byte 1 gives
            ' HolidayType 0.
            intHolidaytype = AscB(Mid(strReply, intLoop + 3, 1)) - 1

            ' Day and month both 0 mark the end of the list. The check runs after the whole record
            ' is decoded, and neither this record nor anything after it is inserted.
            If intHolidayday = 0 AndAlso intHolidaymonth = 0 Then
                Exit For
            End If

            ' New DateTime throws ArgumentOutOfRangeException if only one of day or month is 0 or
            ' the day does not exist in that month, e.g. day 30 month 2; the soft-delete and the
            ' rows already inserted stay in place.
            Dim dteHoliday As DateTime = New DateTime(intHolidayyear, intHolidaymonth, intHolidayday, 0, 0, 0)
            Dim Holiday_ID As Guid = Guid.NewGuid

            Using TS1 As DbConnection = DAL.Common.GetNewConnection()
                ' Each statement uses its own connection and no shared transaction, so this
                ' Holiday row is committed before its SiteHolidays link is written. HolidayDate is
                ' passed as a formatted string and the recurrence columns stay NULL.
                Using TS1Command As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, RecurrenceMode, RecurrenceMonth, RecurrenceWeek, RecurrenceDay, SecurityLevel, LastUpdate, LastUpdateBy, Deleted) " & _
                                            "VALUES (@Holiday_ID, @IsMaster, @Name, @HolidayDate, @RecurrenceMode, NULL, NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", TS1)
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Holiday_ID", DAL.DbDataType.UniqueIdentifier, 16, Holiday_ID))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@IsMaster", DAL.DbDataType.Bit, 1, 0))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DAL.DbDataType.NVarChar, 50, "Site Holiday #" & intCount))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@HolidayDate", DAL.DbDataType.DateTime, 8, Format(dteHoliday, "yyyy-MM-dd HH:mm:ss")))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@RecurrenceMode", DAL.DbDataType.Int, 4, intRecurrencemode))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SecurityLevel", DAL.DbDataType.Int, 4, 0))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdate", DAL.DbDataType.DateTime, 8, Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                    ' The same fixed Guid is written as LastUpdateBy by every insert in this file.
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DAL.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Deleted", DAL.DbDataType.Bit, 1, 0))
                    TS1.Open()
                    TS1Command.ExecuteNonQuery()
                    TS1.Close()
                End Using
            End Using

            Using TS1 As DbConnection = DAL.Common.GetNewConnection()
                ' The link row reuses Holiday_ID to attach the holiday to Site_ID; HolidayType is
                ' stored here rather than on the Holiday row.
                Using TS1Command As DbCommand = DAL.Common.GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, SecurityLevel, LastUpdate, LastUpdateBy) " & _
                                            "VALUES (@Site_ID, @Holiday_ID, @HolidayType, @SecurityLevel, @LastUpdate, @LastUpdateBy)", TS1)
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Holiday_ID", DAL.DbDataType.UniqueIdentifier, 16, Holiday_ID))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@HolidayType", DAL.DbDataType.Int, 4, intHolidaytype))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SecurityLevel", DAL.DbDataType.Int, 4, 0))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdate", DAL.DbDataType.DateTime, 8, Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DAL.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    TS1.Open()
                    TS1Command.ExecuteNonQuery()
                    TS1.Close()
                End Using
            End Using
            ' The counter advances only after both inserts succeed, so names run Site Holiday #1,
            ' #2, #3 in reply order.
            intCount += 1
        Next

        ' This is reached both when the reply runs out and when the terminator record ends the
        ' loop.
        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Holidays")

    End Sub

    ''' <summary>
    ''' Instance method, unlike the Shared DRHolidays. NumberOfHolidays is ByVal, so the numbering
    ''' advanced here is not passed back to the caller.
    ''' </summary>
    Private Sub DRBlockHolidays(ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal NumberOfHolidays As Integer)
        ' --------------------------------------------------------------
        ' Retrieve Block Holidays from Aurora Vending Controller
        ' --------------------------------------------------------------
        Dim strReply As String = String.Empty
        Dim strCmd As String = String.Empty

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Block Holidays")

        ' This is the same poll as in DRHolidays but at &H1E00. No soft-delete follows, so rows
        ' added here sit alongside whatever holidays the site already has.
        If Not PollEpromStatus(SerialNumber, strCmd, &H1E00, &H100, 2, strReply) Then
            WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Block Holidays")
            Exit Sub
        End If

        Dim intHolidaybeginday As Integer
        Dim intHolidaybeginmonth As Integer
        Dim intHolidayendday As Integer
        Dim intHolidayyear As Integer
        Dim intHolidaytype As Integer
        Dim intRecurrencemode As Integer

        ' Records are 8 characters: begin day, end day, begin month, year, type. Characters 6 to 8
        ' of each record are never read.
        For intLoop As Integer = 1 To Len(strReply) Step 8

            ' Unlike DRHolidays, an empty decode of the begin day, end day or begin month is
            ' itself the terminator and is never defaulted to 0.
            If DecimalDoubleToHex(AscB(Mid(strReply, intLoop, 1))) = "" Then Exit For
            intHolidaybeginday = DecimalDoubleToHex(AscB(Mid(strReply, intLoop, 1)))

            If DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 1, 1))) = "" Then Exit For
            intHolidayendday = DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 1, 1)))

            If DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 2, 1))) = "" Then Exit For
            intHolidaybeginmonth = DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 2, 1)))

            If DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 3, 1))) = "" Then
                intRecurrencemode = 1   ' Annual reccurence
                intHolidayyear = Date.Now.Year
            Else
                intRecurrencemode = 0
                ' As in DRHolidays, the year byte passes through DecimalDoubleToHex before 2000
                ' is added.
                intHolidayyear = 2000 + DecimalDoubleToHex(AscB(Mid(strReply, intLoop + 3, 1)))
            End If

            ' Same rule as in DRHolidays: the raw byte less one, not hex-decoded.
            intHolidaytype = AscB(Mid(strReply, intLoop + 4, 1)) - 1

            Dim Holiday_ID As Guid = Guid.NewGuid

            Using TS1 As DbConnection = DAL.Common.GetNewConnection()
                Using TS1Command As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, HolidayEndDate, RecurrenceMode, RecurrenceMonth, RecurrenceWeek, RecurrenceDay, SecurityLevel, LastUpdate, LastUpdateBy, Deleted) " & _
                                            "VALUES (@Holiday_ID, @IsMaster, @Name, @HolidayDate, @HolidayEndDate, @RecurrenceMode, NULL, NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", TS1)
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Holiday_ID", DAL.DbDataType.UniqueIdentifier, 16, Holiday_ID))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@IsMaster", DAL.DbDataType.Bit, 1, 0))
                    ' Names continue from the caller's NumberOfHolidays, e.g. a value of 3 yields
                    ' Site Holiday #3, #4 and so on.
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DAL.DbDataType.NVarChar, 50, String.Format("Site Holiday #{0}", NumberOfHolidays)))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@HolidayDate", DAL.DbDataType.DateTime, 8, Format(New DateTime(intHolidayyear, intHolidaybeginmonth, intHolidaybeginday, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                    ' The end date reuses the begin month and year, so a range never spans months.
                    ' For example, begin 24, end 26, month 12 and year byte &H24 give 2024-12-24
                    ' to 2024-12-26. An end day that does not exist in that month makes New
                    ' DateTime throw.
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@HolidayEndDate", DAL.DbDataType.DateTime, 8, Format(New DateTime(intHolidayyear, intHolidaybeginmonth, intHolidayendday, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@RecurrenceMode", DAL.DbDataType.Int, 4, intRecurrencemode))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SecurityLevel", DAL.DbDataType.Int, 4, 0))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdate", DAL.DbDataType.DateTime, 8, Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DAL.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Deleted", DAL.DbDataType.Bit, 1, 0))
                    TS1.Open()
                    TS1Command.ExecuteNonQuery()
                    TS1.Close()
                End Using
            End Using

            Using TS1 As DbConnection = DAL.Common.GetNewConnection()
                Using TS1Command As DbCommand = DAL.Common.GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, SecurityLevel, LastUpdate, LastUpdateBy) " & _
                                            "VALUES (@Site_ID, @Holiday_ID, @HolidayType, @SecurityLevel, @LastUpdate, @LastUpdateBy)", TS1)
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Holiday_ID", DAL.DbDataType.UniqueIdentifier, 16, Holiday_ID))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@HolidayType", DAL.DbDataType.Int, 4, intHolidaytype))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SecurityLevel", DAL.DbDataType.Int, 4, 0))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdate", DAL.DbDataType.DateTime, 8, Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                    TS1Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DAL.DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    TS1.Open()
                    TS1Command.ExecuteNonQuery()
                    TS1.Close()
                End Using
            End Using
            ' Incremented only after both inserts for the record have run.
            NumberOfHolidays += 1
        Next

        ' This is logged whether the loop ended on a terminator byte or at the end of the reply.
        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Block Holidays")

    End Sub

End Class
