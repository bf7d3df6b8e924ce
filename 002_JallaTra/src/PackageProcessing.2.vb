Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports JallaTra.DAL
Imports JallaTra.DAL.Common

Partial Friend Class PackageProcessing

    ''' <summary>
    ''' Maps a panel command code and memory address to a display label. Every path returns a
    ''' String, despite the Object return type. Some labels end in a space, and that space is part
    ''' of the returned text.
    ''' </summary>
    Private Shared Function GetPackageType(ByVal RequestedAction As Long, ByVal MemoryLocation As String) As Object
        Select Case RequestedAction
            Case MessageTypes.DOOR_LOCK
                Return "Door Lock"
            Case MessageTypes.DOOR_UNLOCK
                Select Case MemoryLocation
                    ' This is a text range, not a numeric one. Strings are compared character by
                    ' character, so "154" also sorts between "1536" and "1616" and is labelled
                    ' Floor Timed Unlock.
                    Case "1536" To "1616"
                        Return "Floor Timed Unlock"
                    Case Else : Return "Door Unlock"
                End Select
            Case MessageTypes.DOOR_PULSE
                Return "Door Pulse"
            Case MessageTypes.DOOR_LOCK_ALL
                Return "Door Lock All"
            Case MessageTypes.DOOR_UNLOCK_ALL
                Return "Door Unlock All"
            Case MessageTypes.DOOR_STATUS
                Return "Door Status"
            Case MessageTypes.FLOOR_OUTPUT_STATUS
                ' This inner Select and several below have no Case Else. An unlisted address drops
                ' out of the outer Select and is returned as the command code by the final Return.
                Select Case MemoryLocation
                    Case "918"
                        Return "Floor Status"
                    Case "1712"
                        Return "Aux Output Status"
                End Select
            Case MessageTypes.TOGGLE_DEVICE
                Select Case MemoryLocation
                    Case "512"
                        Return "Time Zone Toggle"
                    Case "162"
                        Return "Input Toggle"
                    Case "1728", "1736"
                        Return "Aux Output Toggle"
                    Case "9552"
                        Return "IOCB Input Toggle"
                    Case "9632"
                        Return "IOCB Output Toggle"
                End Select
            Case MessageTypes.PANEL_CLOCK_SYNC
                Return "Panel Clock Sync"
            Case MessageTypes.PANEL_NAME
                Return "Panel Name"
            Case MessageTypes.FLOOR_NAME
                Select Case MemoryLocation
                    Case "785"
                        Return "Floor Hold Timer"
                    Case Else
                        Return "Door Name"
                End Select
            Case MessageTypes.INPUT_NAMES
                Return "Input Names"
            Case MessageTypes.REQUEST_TO_EXIT
                Select Case MemoryLocation
                    ' "2545" is also labelled RTE under ANTIPASSBACK_DUALCUSTODY, so both command
                    ' codes give the same label for this address.
                    Case "2545"
                        Return "RTE"
                End Select
            Case MessageTypes.LOAD_DOOR_TIMER_UNLOCK
                Return "Door Timer Unlock"
            Case MessageTypes.EXPANSION_OUTPUT_NAMES
                Return "Aux Output Name "
            Case MessageTypes.DOORHELDOPEN_TIMER
                Return "DoorHeldOpen"
            Case MessageTypes.DOOR_MODES
                Return "Door Mode"
            Case MessageTypes.HOLIDAY
                Return "Holiday"
            Case MessageTypes.INPUTS_ASSIGNED_OUTPUTS
                Return "Inputs Assigned Outputs"
            Case MessageTypes.IO_RULE
                Select Case MemoryLocation
                    Case "2496", "11008"
                        Return "IO Rule"
                    Case "6912"
                        Return "IOCB Timer"
                    Case "8448", "9296"
                        Return "IOCB Rule"
                    Case "9488"
                        Return "Assign Time Zone to IOCB Input"
                    Case "9728"
                        Return "Assign Time Zone to IOCB Output"
                End Select
            Case MessageTypes.DOOR_ALARMS
                Return "DoorAlarms"
            Case MessageTypes.ANTIPASSBACK_DUALCUSTODY
                Select Case MemoryLocation
                    Case "366", "400", "2315"
                        Return "Anti-Passback"
                    Case "880", "848", "1077", "1079"
                        Return "P3"
                    Case "929"
                        Return "Reader Info"
                    Case "2545"
                        Return "RTE"
                    Case "11712"
                        Return "Dual Custody"
                End Select

            Case MessageTypes.STANDARD_OUTPUTS
                Select Case MemoryLocation
                    Case "1168"
                        Return "power fail output"
                    Case "1169"
                        Return "duress output"
                    Case "1170"
                        Return "invalid code output"
                    Case "1171"
                        Return "power fail time"
                End Select
            Case MessageTypes.CHANGE_READER_MODE
                Return "Change Reader Mode"
            Case MessageTypes.SYSTEM
                Select Case MemoryLocation
                    Case "1288"
                        Return "Password"
                    Case "246"
                        Return "Update All Users"
                End Select
            Case MessageTypes.INPUT_STATUS
                Return "Input Status "
            Case MessageTypes.SCHEDULE_STATUS
                Return "Schedule Status "
            Case MessageTypes.LOAD_GROUP_ACCESS_LEVELS
                Return "Group Access Levels "
            Case MessageTypes.LOAD_SCHEDULE
                Return "Schedule "
            Case MessageTypes.ASSIGN_SCHEDULE_TO_INPUT
                Return "Assign Schedule To Input"
            Case MessageTypes.ASSIGN_SCHEDULE_TO_AUX_OUTPUT
                Return "Assign Schedule To Aux Output "
            Case MessageTypes.ASSIGN_SCHEDULE_TO_DOOR
                Return "Assign Schedule To Door "
            Case MessageTypes.ASSIGN_SCHEDULE_TO_READER
                Return "Assign Schedule To Reader "
            Case MessageTypes.SCHEDULE_TASK
                Return "Schedule"
            Case MessageTypes.ASSIGN_SCHEDULE_TO_FLOOR
                Return "Assign Schedule To Floor "
            Case MessageTypes.ALL_CREDENTIALS
                Return "All Credentials"
            Case MessageTypes.APBCREDENTIAL
                Return "Credential"
            Case MessageTypes.RESTANTIPASSBACK
                Return "Rest Anti Passback"
            Case MessageTypes.ASSIGN_SCHEDULE_TO_DOOR_TIMED_UNLOCK
                Return "Schedule"
            Case MessageTypes.ASSIGN_SCHEDULE_TO_DOOR_HELD_OPEN
                Return "Schedule"
            Case MessageTypes.HANDICAP_DOOR_TIME_UNLOCK
                Return "Handicap Door Time Unlock"
            Case MessageTypes.HANDICAP_DOOR_HELD_OPEN_TIMER
                Return "Handicap Door Held Open Timer "
            Case MessageTypes.READER_MODE_STATUS
                Return "Reader Mode Status "
            Case MessageTypes.DISASTER_RECOVERY
                Return "Disaster Recovery"
            Case MessageTypes.READERDIAG
                Return "Reader Diag "
            Case MessageTypes.IOCBOUTPUT_STATUS
                Return "IOCBOutput Status "
            Case MessageTypes.IOCBINPUT_STATUS
                Return "IOCBInput tatus "
            Case MessageTypes.LOCKDOWN_STATUS
                Return "Lockdown Status "
            Case MessageTypes.IOCBPULSE
                Return "IOCB Pulse "
            Case MessageTypes.SECUREFLOOR
                Return "Secure Floor "
            Case MessageTypes.UNSECUREFLOOR
                Return "Unsecure Floor "
            Case MessageTypes.CARDCOUNT
                Return "Card Count "
            Case MessageTypes.WATCHDOG
                Return "Watch Dog"
            Case MessageTypes.RETRIEVE_JUMPERS
                Return "Retrieve Jumpers"
            Case MessageTypes.MEMORY_VIEWER
                Return "Memory Viewer"
            Case MessageTypes.LOCKDOWN_ON
                Return "Lockdown On"
            Case MessageTypes.LOCKDOWN_OFF
                Return "Lockdown Off"
            Case MessageTypes.FIRMWARE
                Return "Firmware Verson"
            Case MessageTypes.KONESPECIFICMASK
                Return "KONE Specific Mask"
            Case Else
                Return RequestedAction.ToString()
        End Select
        ' This line is reached only when an inner Select matches no address. The result is then
        ' the code's number as text, the same as for an unknown code.
        Return RequestedAction.ToString()
    End Function

    ''' <summary>
    ''' Writes a new status for one queued package through the stored procedure. Errors from opening
    ''' or executing propagate to the caller, and the Using blocks still dispose the command and the
    ''' connection.
    ''' </summary>
    Private Shared Sub UpdateServerPackageStatus(ByVal Package_ID As Guid, ByVal Status As Integer)
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = GetNewCommand("[sp_UpdateServerPackageStatus]", cn)
                cmd.CommandType = CommandType.StoredProcedure
                ' The sizes match the types: 16 bytes for a GUID and 4 bytes for an Int.
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Package_ID))
                cmd.Parameters.Add(CreateParameterWithValue("@Status", DbDataType.Int, 4, Status))

                cn.Open()
                ' The affected-row count is not read, so an ID with no matching row returns
                ' normally.
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Turns a time-zone transition rule into the actual date and time for the given year.
    ''' </summary>
    Private Shared Function GetAdjustmentDate(ByVal transitionTime As TimeZoneInfo.TransitionTime,
        ByVal year As Integer) As DateTime

        ' A fixed-date result is at midnight. Unlike the floating branch, it ignores TimeOfDay.
        If transitionTime.IsFixedDateRule Then
            ' fixed date rule
            Return New DateTime(year, transitionTime.Month, transitionTime.Day)
        Else
            ' floating date rule
            Dim calendar As Calendar = CultureInfo.CurrentCulture.Calendar
            ' This is the first day of the requested week: week 1 gives day 1, week 2 gives day 8,
            ' and week 5 gives day 29. That day always falls on the same weekday as the 1st.
            Dim weekOfMonth As Integer = (transitionTime.Week * 7) - 6
            Dim firstDayOfWeek As Integer = calendar.GetDayOfWeek(New DateTime(year, transitionTime.Month, 1))
            Dim resultDay As Integer
            ' DayOfWeek runs from Sunday = 0 to Saturday = 6, so both branches below add an offset
            ' of 0 to 6 days.
            Dim targetDayOfWeek As Integer = CType(transitionTime.DayOfWeek, Integer)
            If firstDayOfWeek <= targetDayOfWeek Then
                resultDay = weekOfMonth + (targetDayOfWeek - firstDayOfWeek)
            Else
                ' For example, if the 1st is a Friday (5) and the rule is the second Sunday (0),
                ' the result is 8 + (7 - 5 + 0) = 10, the 10th.
                resultDay = weekOfMonth + (7 - firstDayOfWeek + targetDayOfWeek)
            End If
            ' For example, in a 30-day month starting on a Friday, week 5 Sunday gives 29 + 2 =
            ' 31. Subtracting 7 gives 24, which is the last Sunday.
            If resultDay > calendar.GetDaysInMonth(year, transitionTime.Month) Then
                ' this can happen if we've been asked for week 5
                ' if week 5 does not occur in that month, we must use week 4
                resultDay -= 7
            End If
            ' Only the hour, minute and second of TimeOfDay are used. Milliseconds are dropped.
            Return New DateTime(year, transitionTime.Month, resultDay,
                    transitionTime.TimeOfDay.Hour,
                    transitionTime.TimeOfDay.Minute,
                    transitionTime.TimeOfDay.Second)
        End If
    End Function

End Class
