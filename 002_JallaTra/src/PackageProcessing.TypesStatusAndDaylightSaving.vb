' Turns a package's requested-action code and memory-location string into a readable label, writes
' a package's status through a stored procedure, and works out the calendar date on which a
' TimeZoneInfo transition rule falls in a given year. The three shared helpers keep no common
' state and do not call one another. GetPackageType matches the action code first and, for several
' codes, narrows the label by memory location. Any combination it does not recognise comes back as
' the action code's number in text form.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports JallaTra.DAL
Imports JallaTra.DAL.Common

Partial Friend Class PackageProcessing

    ''' <summary>
    ''' Every path returns a String, even though the return type is Object. For codes with an inner
    ''' Select on MemoryLocation, an unmatched location leaves the outer Select without returning.
    ''' Execution then reaches the final Return, so AUXOUTPUT_STATUS with "999", for example, yields
    ''' the action code's digits.
    ''' </summary>
    Private Shared Function GetPackageType(ByVal RequestedAction As Long, ByVal MemoryLocation As String) As Object
        Select Case RequestedAction
            Case Enums.PackageType.DOOR_LOCK
                Return "Door Lock"
            Case Enums.PackageType.DOOR_UNLOCK
                Dim address As Integer
                ' NumberStyles.None accepts only plain digits, so a sign, spaces or separators
                ' make TryParse fail. That failure maps to -1, which lands in Case Else. For
                ' example "1600" gives Floor Timed Unlock, while " 1600" or "1617" give Door
                ' Unlock.
                Select Case If(Integer.TryParse(MemoryLocation, NumberStyles.None, CultureInfo.InvariantCulture, address), address, -1)
                    ' This is a numeric range. Only addresses 1536 through 1616 are labelled
                    ' Floor Timed Unlock.
                    Case 1536 To 1616
                        Return "Floor Timed Unlock"
                    Case Else : Return "Door Unlock"
                End Select
            Case Enums.PackageType.DOOR_PULSE
                Return "Door Pulse"
            Case Enums.PackageType.DOOR_LOCK_ALL
                Return "Door Lock All"
            Case Enums.PackageType.DOOR_UNLOCK_ALL
                Return "Door Unlock All"
            Case Enums.PackageType.DOOR_STATUS
                Return "Door Status"
            Case Enums.PackageType.AUXOUTPUT_STATUS
                ' Unlike the door-unlock branch, these inner matches compare the raw text, so
                ' "0918" does not match "918" and falls through to the final Return.
                Select Case MemoryLocation
                    Case "918"
                        Return "Floor Status"
                    Case "1712"
                        Return "Aux Output Status"
                End Select
            Case Enums.PackageType.AUXOUTPUT_UPDATESTATUS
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
            Case Enums.PackageType.SETPANEL_TIME
                Return "Panel Clock Sync"
            Case Enums.PackageType.SETPANEL_ACUNAME
                Return "Panel Name"
            Case Enums.PackageType.SETPANEL_DOORNAMES
                ' Any location other than "785", including an empty string, is labelled Door Name,
                ' so this code never reaches the final Return.
                Select Case MemoryLocation
                    Case "785"
                        Return "Floor Hold Timer"
                    Case Else
                        Return "Door Name"
                End Select
            Case Enums.PackageType.SETPANEL_AUXINPUTNAMES
                Return "Input Names"
            Case Enums.PackageType.SETPANEL_READERNAMES
                ' Only "2545" has a label here, and every other reader-names location falls
                ' through to the final Return.
                Select Case MemoryLocation
                    ' "2545" is also labelled RTE under SETPANEL_READERINFO, so both command
                    ' codes give the same label for this address.
                    Case "2545"
                        Return "RTE"
                End Select
            Case Enums.PackageType.SETPANEL_DOORTIMER1
                Return "Door Timer Unlock"
            Case Enums.PackageType.SETPANEL_AUXOUTPUTNAMES
                Return "Aux Output Name "
            Case Enums.PackageType.SETPANEL_DOORTIMER2
                Return "DoorHeldOpen"
            Case Enums.PackageType.SETPANEL_DOORTIMER3
                Return "Door Mode"
            Case Enums.PackageType.SETPANEL_HOLIDAYS
                Return "Holiday"
            Case Enums.PackageType.SETPANEL_AUXOUTPUTAUXINPUT
                Return "Inputs Assigned Outputs"
            Case Enums.PackageType.SETPANEL_AUXOUTPUTSUPINPUT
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
            Case Enums.PackageType.SETPANEL_AUXOUTPUTDOORALARMS
                Return "DoorAlarms"
            Case Enums.PackageType.SETPANEL_READERINFO
                ' Several locations share one label here; "880", "848", "1077" and "1079" all
                ' return P3, and any location not listed falls through.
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

            Case Enums.PackageType.SETPANEL_AUXOUTPUTPOWERFAILURE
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
            Case Enums.PackageType.SETPANEL_SETREADERACCESSMODES
                Return "Change Reader Mode"
            Case Enums.PackageType.SETPANEL_NEWPASSWORD
                Select Case MemoryLocation
                    Case "1288"
                        Return "Password"
                    Case "246"
                        Return "Update All Users"
                End Select
            Case Enums.PackageType.AI_STATUS
                Return "Input Status "
            Case Enums.PackageType.TZ_STATUS
                Return "Schedule Status "
            Case Enums.PackageType.SETPANEL_GROUPUPDATE
                Return "Group Access Levels "
            Case Enums.PackageType.SETPANEL_TZ
                Return "Schedule "
            Case Enums.PackageType.SETPANEL_TZAI
                Return "Assign Schedule To Input"
            Case Enums.PackageType.SETPANEL_TZAO
                Return "Assign Schedule To Aux Output "
            Case Enums.PackageType.SETPANEL_TZDOORS
                Return "Assign Schedule To Door "
            Case Enums.PackageType.SETPANEL_TZREADERS
                Return "Assign Schedule To Reader "
            Case Enums.PackageType.SETPANEL_ELVTZ
                Return "Schedule"
            Case Enums.PackageType.SETPANEL_ELVTZFLOORS
                Return "Assign Schedule To Floor "
            Case Enums.PackageType.SETPANEL_UPLOADALLCARDS
                Return "All Credentials"
            Case Enums.PackageType.SETPANEL_UPLOADCHANGEDCARDS
                Return "Credential"
            Case Enums.PackageType.RESETAP_STATUS
                Return "Rest Anti Passback"
            Case Enums.PackageType.SETPANEL_TZALL
                Return "Schedule"
            Case Enums.PackageType.SETPANEL_ELVTZALL
                Return "Schedule"
            Case Enums.PackageType.SETPANEL_DOORTIMER4
                Return "Handicap Door Time Unlock"
            Case Enums.PackageType.SETPANEL_DOORTIMER5
                Return "Handicap Door Held Open Timer "
            Case Enums.PackageType.READERACCESS_STATUS
                Return "Reader Mode Status "
            Case Enums.PackageType.DMA_DATA_REQUEST
                Return "Disaster Recovery"
            Case Enums.PackageType.READERDIAG_ENTRY
                Return "Reader Diag "
            Case Enums.PackageType.IOCBOUTPUT_STATUS
                Return "IOCBOutput Status "
            Case Enums.PackageType.IOCBINPUT_STATUS
                Return "IOCBInput tatus "
            Case Enums.PackageType.VIEWMEMORY
                Return "Lockdown Status "
            Case Enums.PackageType.PULSE_IOCBOUTPUT
                Return "IOCB Pulse "
            Case Enums.PackageType.ELV_FLOOR_SECURE
                Return "Secure Floor "
            Case Enums.PackageType.ELV_FLOOR_UNSECURE
                Return "Unsecure Floor "
            Case Enums.PackageType.GETCARD_COUNT
                Return "Card Count "
            Case Enums.PackageType.WatchDog
                Return "Watch Dog"
            Case Enums.PackageType.JumperSettings
                Return "Retrieve Jumpers"
            Case Enums.PackageType.MemoryViewer
                Return "Memory Viewer"
            Case Enums.PackageType.TOGGLE_LDON
                Return "Lockdown On"
            Case Enums.PackageType.TOGGLE_LDOFF
                Return "Lockdown Off"
            Case Enums.PackageType.SETPANEL_Version
                Return "Firmware Verson"
            Case Enums.PackageType.KONE_Specific_Connected_Mask
                Return "KONE Specific Mask"
            ' Action codes not listed above return their number as text directly, which is the
            ' same result the final Return gives for unmatched locations.
            Case Else
                Return RequestedAction.ToString()
        End Select
        ' Reached only when an inner Select on MemoryLocation finds no match, since every other
        ' branch returns.
        Return RequestedAction.ToString()
    End Function

    ''' <summary>
    ''' Writes one package's status over its own short-lived connection and discards the
    ''' affected-row count from ExecuteNonQuery. Exceptions from opening or executing propagate to
    ''' the caller, and the Using blocks still dispose the command and connection.
    ''' </summary>
    Private Shared Sub UpdateServerPackageStatus(ByVal Package_ID As Guid, ByVal Status As Integer)
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = GetNewCommand("[sp_UpdateServerPackageStatus]", cn)
                cmd.CommandType = CommandType.StoredProcedure
                ' The declared sizes match the SQL types: 16 bytes for a uniqueidentifier and 4
                ' bytes for an int.
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Package_ID))
                cmd.Parameters.Add(CreateParameterWithValue("@Status", DbDataType.Int, 4, Status))

                ' The connection is opened only after the command is fully built, so it stays open
                ' just for the single call.
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Resolves a transition rule to a concrete DateTime for the requested year, and the result has
    ''' Unspecified kind.
    ''' </summary>
    Private Shared Function GetAdjustmentDate(ByVal transitionTime As TimeZoneInfo.TransitionTime,
        ByVal year As Integer) As DateTime

        ' A fixed-date rule yields midnight on its Month and Day, because the rule's TimeOfDay is
        ' applied only in the floating branch below.
        If transitionTime.IsFixedDateRule Then
            ' fixed date rule
            Return New DateTime(year, transitionTime.Month, transitionTime.Day)
        Else
            ' floating date rule
            Dim calendar As Calendar = CultureInfo.CurrentCulture.Calendar
            ' This is the day number on which the requested week starts: week 1 starts on day 1,
            ' week 2 on day 8 and week 5 on day 29.
            Dim weekOfMonth As Integer = (transitionTime.Week * 7) - 6
            ' DayOfWeek values run from Sunday as 0 to Saturday as 6, and here the value is taken
            ' for the first of the month using the current culture's calendar.
            Dim firstDayOfWeek As Integer = calendar.GetDayOfWeek(New DateTime(year, transitionTime.Month, 1))
            Dim resultDay As Integer
            Dim targetDayOfWeek As Integer = CType(transitionTime.DayOfWeek, Integer)
            ' Adds the days from the month's first weekday forward to the target weekday, wrapping
            ' past Saturday when the target comes earlier in the week. If the month starts on a
            ' Friday (5) and the rule asks for the second Sunday (0), the Else branch gives 8 + (7
            ' - 5 + 0) = 10.
            If firstDayOfWeek <= targetDayOfWeek Then
                resultDay = weekOfMonth + (targetDayOfWeek - firstDayOfWeek)
            Else
                resultDay = weekOfMonth + (7 - firstDayOfWeek + targetDayOfWeek)
            End If
            ' For a 30-day month starting on a Monday (1), week 5 Sunday gives 29 + (7 - 1 + 0) =
            ' 35. That exceeds 30, so the result becomes 28, the month's last Sunday.
            If resultDay > calendar.GetDaysInMonth(year, transitionTime.Month) Then
                ' this can happen if we've been asked for week 5
                ' if week 5 does not occur in that month, we must use week 4
                resultDay -= 7
            End If
            ' The rule's hour, minute and second are attached to the computed day, and fractions
            ' of a second are not included.
            Return New DateTime(year, transitionTime.Month, resultDay,
                    transitionTime.TimeOfDay.Hour,
                    transitionTime.TimeOfDay.Minute,
                    transitionTime.TimeOfDay.Second)
        End If
    End Function

End Class
