Imports System.Data.Common

Partial Class DisasterRecovery
    ''' <summary>
    ''' Rebuilds the schedules of the site's time zones from the controller's zone table, the
    ''' table the schedule download writes: 42-byte records from &amp;H2000 in bank 2. A record
    ''' holds 20 BCD hour/minute pairs (Monday to Sunday start/stop, then Holiday1 to Holiday3
    ''' start/stop), the time zone number and a zero byte. The table ends at the first record with
    ''' number 0.
    ''' </summary>
    Private Shared Sub DRSchedules(ByVal Site_ID As Guid, ByVal SerialNumber As String)
        Dim Fields() As String = {"MondayStart", "MondayStop", "TuesdayStart", "TuesdayStop", "WednesdayStart", "WednesdayStop", "ThursdayStart", "ThursdayStop",
                                  "FridayStart", "FridayStop", "SaturdayStart", "SaturdayStop", "SundayStart", "SundayStop",
                                  "Holiday1Start", "Holiday1Stop", "Holiday2Start", "Holiday2Stop", "Holiday3Start", "Holiday3Stop"}
        Dim tID As String = Nothing
        Dim Location As Integer = &H2000

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Schedules")

        Dim SetList As String = String.Join(", ", Fields.Select(Function(f) $"{f} = @{f}"))
        Dim SQL As String = "DECLARE @TimeZone_ID UNIQUEIDENTIFIER = (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " &
                            "IF @TimeZone_ID IS NOT NULL " &
                            $"IF EXISTS (SELECT TimeZone_ID FROM Schedule WHERE TimeZone_ID = @TimeZone_ID) UPDATE Schedule SET {SetList} WHERE TimeZone_ID = @TimeZone_ID " &
                            $"ELSE INSERT INTO Schedule (TimeZone_ID, {String.Join(", ", Fields)}) VALUES (@TimeZone_ID, {String.Join(", ", Fields.Select(Function(f) "@" & f))}) "

        Using Connection As DbConnection = DAL.Common.GetNewConnection
            Connection.Open()

            ' 256 records fill the sixteen 672-byte blocks the download writes before its gap.
            For Slot As Integer = 1 To 256
                Dim Record As String = Nothing
                If Not PollEpromStatus(SerialNumber, tID, Location, 42, 2, Record) OrElse Len(Record) < 42 Then
                    WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Schedules")
                    Exit Sub
                End If

                Dim TimeZoneNumber As Integer = AscB(Mid(Record, 41, 1))
                If TimeZoneNumber = 0 Then Exit For

                Using Command As DbCommand = DAL.Common.GetNewCommand(SQL, Connection)
                    Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                    Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DAL.DbDataType.Int, 4, TimeZoneNumber))
                    For Field As Integer = 0 To Fields.Length - 1 Step 2
                        ' A start and stop both at 00:00 is how the download writes an empty day.
                        Dim StartTime As Object = ScheduleTime(Mid(Record, Field * 2 + 1, 2))
                        Dim StopTime As Object = ScheduleTime(Mid(Record, Field * 2 + 3, 2))
                        Dim Empty As Boolean = StartTime.Equals(StopTime) AndAlso CDate(StartTime).TimeOfDay = TimeSpan.Zero
                        Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@" & Fields(Field), DAL.DbDataType.DateTime, 8, If(Empty, DBNull.Value, StartTime)))
                        Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@" & Fields(Field + 1), DAL.DbDataType.DateTime, 8, If(Empty, DBNull.Value, StopTime)))
                    Next
                    Command.ExecuteNonQuery()
                End Using

                Location += 42
            Next

            Connection.Close()
        End Using

        WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Schedules")
    End Sub

    ''' <summary>
    ''' Two BCD characters, hour then minute, as a time on SQL Server's base date. &amp;H23 &amp;H45
    ''' gives 23:45.
    ''' </summary>
    Private Shared Function ScheduleTime(ByVal HourMinute As String) As Object
        Dim Hour As Integer = Val(Hex(AscB(Mid(HourMinute, 1, 1))))
        Dim Minute As Integer = Val(Hex(AscB(Mid(HourMinute, 2, 1))))
        Return New DateTime(1900, 1, 1, Hour, Minute, 0)
    End Function
End Class
