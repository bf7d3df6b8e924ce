' Polls blocks of bytes from the panel identified by SerialNumber through PollEpromStatus and
' writes each byte, as a time zone, into the database for IOCB inputs and outputs, floors, door
' group access levels and elevator group access levels. Every method follows the same path: log a
' start entry, poll a block, then for each byte pick a TimeZone_ID expression and run one UPDATE
' per byte over one open connection. A byte of 0 or 255 maps to a fixed literal ID, and any other
' byte is looked up as a TimeZoneNumber in the site's SiteTimeZones, falling back to
' Default_TimeZone_ID. The SQL is built by concatenating the chosen fragment into a String.Format
' template, so the fragment's placeholders share the UPDATE's argument list.
Imports JallaTra.Status
Partial Class DisasterRecovery

    ''' <summary>
    ''' Polls two 64-byte blocks, one for IOCB inputs and one for outputs, and stores byte n as the
    ''' time zone of IOCB number n of this panel. The two blocks are handled independently: if the
    ''' input poll fails, that failure is logged and the output poll still runs.
    ''' </summary>
    Private Shared Sub DRScheduleAssignmentIOCBs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Default_TimeZone_ID As Guid)
        Dim Result As String = Nothing
        Dim EmptyError As String = Nothing
        Dim Command As Data.Common.DbCommand
        Dim i As Integer
        Dim Timezone As String

        Commands.WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")
        ' On success the returned bytes are read from Result, one character per IOCB. On failure
        ' nothing is written and only the failure log entry follows.
        If PollEpromStatus(SerialNumber, EmptyError, 9488, 64, 0, Result) = True Then
            ' A fresh connection is opened for this block and reused by all 64 updates.
            Dim ConnectionTemp As Data.Common.DbConnection = DAL.Common.GetNewConnection
            ConnectionTemp.Open()
            For i = 1 To 64
                ' Byte values 0 and 255 bypass the lookup and use fixed IDs. Every other value is
                ' treated as a site time zone number.
                If Utils.AscB(Mid$(Result, i, 1)) = 0 Then
                    Timezone = "'846E966E-0000-0000-0000-0000846E966E' "
                ElseIf Utils.AscB(Mid$(Result, i, 1)) = 255 Then
                    Timezone = "'846E966E-2400-2400-2400-2400846E966E' "
                Else
                    ' When the site has a SiteTimeZones row with this TimeZoneNumber, its
                    ' TimeZone_ID is used; otherwise the CASE yields placeholder {4}, the default
                    ' time zone. For example, a byte of 5 becomes TimeZoneNumber = 5 in both
                    ' subqueries.
                    Timezone = "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID " & _
                            "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{4}' END " & _
                            "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) "
                End If
                ' The fragment is joined in before String.Format, so its {1}, {3} and {4} are
                ' filled from the same arguments: {0} panel, {1} site, {2} IOCB number i, {3} byte
                ' value and {4} default time zone. Type = 1 limits this block to input rows.
                Command = DAL.Common.GetNewCommand(String.Format("UPDATE IOCB SET TimeZone_ID = " & Timezone & _
                                                                 "WHERE Panel_ID = '{0}' AND Number = {2} AND Type = 1", _
                                             Panel_ID, Site_ID, i, Utils.AscB(Mid$(Result, i, 1)), Default_TimeZone_ID.ToString()), ConnectionTemp)
                Command.ExecuteNonQuery()
            Next i
            ConnectionTemp.Close()
            Commands.WriteSystemLog(Site_ID.ToString(), 20, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")
        Else
            Commands.WriteSystemLog(Site_ID.ToString(), 11, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")
        End If

        Commands.WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")
        ' Same steps as the input block, but against its own address and writing rows with Type =
        ' 0. This poll overwrites Result.
        If PollEpromStatus(SerialNumber, EmptyError, 9728, 64, 0, Result) = True Then
            Dim ConnectionTemp As Data.Common.DbConnection = DAL.Common.GetNewConnection
            ConnectionTemp.Open()
            For i = 1 To 64
                If Utils.AscB(Mid$(Result, i, 1)) = 0 Then
                    Timezone = "'846E966E-0000-0000-0000-0000846E966E' "
                ElseIf Utils.AscB(Mid$(Result, i, 1)) = 255 Then
                    Timezone = "'846E966E-2400-2400-2400-2400846E966E' "
                Else
                    Timezone = "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID " & _
                            "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{4}' END " & _
                            "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) "
                End If
                Command = DAL.Common.GetNewCommand(String.Format("UPDATE IOCB SET TimeZone_ID = " & Timezone & _
                                                                 "WHERE Panel_ID = '{0}' AND Number = {2} AND Type = 0", _
                                             Panel_ID, Site_ID, i, Utils.AscB(Mid$(Result, i, 1)), Default_TimeZone_ID.ToString()), ConnectionTemp)
                Command.ExecuteNonQuery()
            Next i
            ConnectionTemp.Close()
            Commands.WriteSystemLog(Site_ID.ToString(), 20, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")
        Else
            Commands.WriteSystemLog(Site_ID.ToString(), 11, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")
        End If
    End Sub
    ''' <remarks>
    ''' Retrieve and store Floor Schedule Assignment.
    ''' </remarks>
    Private Shared Sub DRScheduleAssignmentFloors(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Floors As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim Result As String = Nothing
        Dim EmptyError As String = Nothing
        Dim Command As Data.Common.DbCommand
        Dim i As Integer
        Dim Timezone As String

        Commands.WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve Floor Schedule Assignment")

        If PollEpromStatus(SerialNumber, EmptyError, 924, 40, 0, Result) = True Then
            Dim ConnectionTemp As Data.Common.DbConnection = DAL.Common.GetNewConnection
            ConnectionTemp.Open()
            For i = 1 To Floors
                If Utils.AscB(Mid$(Result, i, 1)) = 0 Then
                    Timezone = "'846E966E-0000-0000-0000-0000846E966E' "
                ElseIf Utils.AscB(Mid$(Result, i, 1)) = 255 Then
                    Timezone = "'846E966E-2400-2400-2400-2400846E966E' "
                Else
                    Timezone = "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID " & _
                            "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{4}' END " & _
                            "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) "
                End If
                ' UPDATE with FROM and joins through BankFloors and ECU ties the floor to this
                ' panel. A floor number present in several of the panel's banks updates each
                ' matching row, and a number with no match updates nothing.
                Command = DAL.Common.GetNewCommand(String.Format("UPDATE Floor SET TimeZone_ID = " & Timezone & _
                                                                 "FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID " & _
                                                                 "INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = '{0}' AND Floor.Number = {2} ", _
                                             Panel_ID, Site_ID, i, Utils.AscB(Mid$(Result, i, 1)), Default_TimeZone_ID.ToString()), ConnectionTemp)
                Command.ExecuteNonQuery()
            Next i
            ConnectionTemp.Close()
            Commands.WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve Floor Schedule Assignment")
        Else
            Commands.WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve Floor Schedule Assignment")
        End If


    End Sub
    ''' <remarks>
    ''' Retrieve and store access levels for Door Groups.
    ''' </remarks>
    Private Shared Sub DRDoorGroupAccess(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim Result As String
        Dim EmptyError As String = Nothing
        Dim Command As Data.Common.DbCommand
        Dim i As Integer
        Dim j As Integer
        Dim Timezone As String
        Dim Connection As Data.Common.DbConnection = DAL.Common.GetNewConnection()

        Commands.WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve Door Group Access Levels")
        Connection.Open()
        ' Group i's block starts at 8192 + (i - 1) * 8, so group 1 reads from 8192, group 2 from
        ' 8200 and group 511 from 12272.
        For i = 1 To 511
            ' Clears the previous group's bytes before the next poll.
            Result = Nothing
            ' A failed poll skips that group without a log entry, and the loop moves on to the
            ' next group.
            If PollEpromStatus(SerialNumber, EmptyError, 8192 + (i - 1) * 8, 8, 3, Result) = True Then
                ' Only the first Readers bytes of the 8 are used.
                For j = 1 To Readers
                    If Utils.AscB(Mid$(Result, j, 1)) = 0 Then
                        Timezone = "'846E966E-0000-0000-0000-0000846E966E' "
                    ElseIf Utils.AscB(Mid$(Result, j, 1)) = 255 Then
                        Timezone = "'846E966E-2400-2400-2400-2400846E966E' "
                    Else
                        ' Here the fallback is {5}, because {4} is taken by the reader number j.
                        Timezone = "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID " & _
                                "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{5}' END " & _
                                "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) "
                    End If
                    ' Reader_ID and Group_ID come from scalar subqueries: reader j on this panel,
                    ' and group i among the site's groups via SiteGroups. If either finds no row,
                    ' the comparison is against NULL, so no row is updated.
                    Command = DAL.Common.GetNewCommand(String.Format("UPDATE DoorGroupAccessLevel SET TimeZone_ID = " & Timezone & _
                                                                     "WHERE Reader_ID = (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = '{0}' AND Number = {4}) " & _
                                                                     "AND Group_ID = (SELECT [Group].ID From [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " & _
                                                                     "WHERE SiteGroups.Site_ID = '{1}' AND [Group].Number = {2}) ", _
                                                Panel_ID, Site_ID, i, Utils.AscB(Mid$(Result, j, 1)), j, Default_TimeZone_ID.ToString()), Connection)
                    Command.ExecuteNonQuery()
                Next j
            End If
        Next i
        Connection.Close()
        ' Completion is logged after the loop whether or not any group poll succeeded.
        Commands.WriteSystemLog(Site_ID.ToString(), 20, "Disaster Recovery: Retrieve Door Group Access Levels")
    End Sub
    ''' <remarks>
    ''' Retrieve and store Elevator Group Access Levels.
    ''' </remarks>
    Private Shared Sub DRElevatorGroupAccess(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Floors As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim Result As String
        Dim EmptyError As String = Nothing
        Dim Command As Data.Common.DbCommand
        Dim i As Integer
        Dim j As Integer
        Dim Timezone As String
        Dim Connection As Data.Common.DbConnection = DAL.Common.GetNewConnection()

        Commands.WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve Elevator Group Access Levels")
        Connection.Open()
        For i = 1 To 511
            Result = Nothing
            ' Addresses step by 40 from the same base 8192 used for door groups, so group 2 starts
            ' at 8232 and group 511 at 28592.
            If PollEpromStatus(SerialNumber, EmptyError, 8192 + (i - 1) * 40, 40, 3, Result) = True Then
                ' Only the first Floors bytes of each 40-byte block are used.
                For j = 1 To Floors
                    If Utils.AscB(Mid$(Result, j, 1)) = 0 Then
                        Timezone = "'846E966E-0000-0000-0000-0000846E966E' "
                    ElseIf Utils.AscB(Mid$(Result, j, 1)) = 255 Then
                        Timezone = "'846E966E-2400-2400-2400-2400846E966E' "
                    Else
                        Timezone = "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID " & _
                                "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{5}' END " & _
                                "FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) "
                    End If
                    ' Floor_ID is resolved as floor number j in a bank served by an ECU of this
                    ' panel. As in the door method, {4} is j and {5} is the default time zone, and
                    ' a floor or group with no match leaves no row updated.
                    Command = DAL.Common.GetNewCommand(String.Format("UPDATE ElevatorGroupAccessLevel SET TimeZone_ID = " & Timezone & _
                                                                     "WHERE Floor_ID = (SELECT Floor.ID FROM Floor WITH (NOLOCK) INNER JOIN BankFloors WITH (NOLOCK) " & _
                                                                     "ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = '{0}' AND Floor.Number = {4}) " & _
                                                                     "AND Group_ID = (SELECT [Group].ID From [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) " & _
                                                                     "ON SiteGroups.Group_ID = [Group].ID WHERE SiteGroups.Site_ID = '{1}' AND [Group].Number = {2}) ", _
                                                Panel_ID, Site_ID, i, Utils.AscB(Mid$(Result, j, 1)), j, Default_TimeZone_ID.ToString()), Connection)
                    Command.ExecuteNonQuery()
                Next j
            End If
        Next i
        Connection.Close()
        Commands.WriteSystemLog(Site_ID.ToString(), 20, "Disaster Recovery: Retrieve Elevator Group Access Levels")
    End Sub
End Class
