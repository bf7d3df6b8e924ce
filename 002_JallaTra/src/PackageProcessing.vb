' Takes up to five queued ServerPackage rows for one comms object's panels, carries out each one
' against its panel, and writes the result back as the row's status. CommsObj.Type chooses the
' selection query. Each row's Panel_ID is matched against the caller's Panels list, the panel's
' port is opened and the unit unlocked, and the RequestedAction value picks a branch. A branch may
' send memory uploads, poll status or write results to the database through the DAL, PackagesComm,
' Commands and Status helpers. Every branch leaves its verdict in cmd_success and, except for one
' retry path, falls into the DonePackage block, which sets status 10, 1 or 20, logs failures and
' locks the unit again. Any exception ends the whole batch, and a database exception also pauses
' the thread for a minute.
Imports System.Data.Common
Imports System.Threading

Partial Friend Class PackageProcessing

#Region "Methods"

    Public Overloads Shared Sub ProcessPackage( _
                                ByRef CommsObj As Comms, _
                                ByRef Panels As List(Of Panel), _
                                Optional ByVal IP As String = Nothing, _
                                Optional ByVal Site_ID As Guid = Nothing, _
                                Optional ByVal ipItem As IPInfo = Nothing)

        ' Set from each row before its panel is looked up, and then used by the lookup lambda, the
        ' status updates and the per-panel database writes in the branches.
        Dim ToPanel_ID As Guid
        ' Declared outside the Try so the Catch can mark the package being worked on as failed. It
        ' stays Guid.Empty until the first row is read, so an exception while fetching rows
        ' changes no package status.
        Dim PackageID As Guid
        Dim Answer_pending As Boolean = False
        ' Holds the selection query first and is reused later by the time-zone and jumper branches
        ' for their own queries. Every query binds its values as parameters; String.Format only
        ' splices in fixed filter fragments.
        Dim Sql As String
        ' All three queries share a core: at most five rows, ServerPackage read WITH (READPAST) so
        ' rows locked by another session are passed over rather than waited on, status 1 or 30,
        ' device status 0 (or 3 only for action 62), and ordering by Priority and then
        ' DateCreated, so lower Priority values and older rows go first.
        Select Case CommsObj.Type
            Case Enums.CommsType.Reverse
                ' Uses And, not AndAlso, so both IDs are read either way. A Nothing ipItem throws
                ' here, and the Catch then returns before any package status is touched.
                If (Not (ipItem.Master_ID.Equals(Guid.Empty)) And Not (ipItem.Site_ID.Equals(Guid.Empty))) Then
                    ' Limits the rows to one site and to the master panel plus the panels whose
                    ' CommsMasterPanel_ID points at it. This query also drops deleted panels and
                    ' sites with polling suspended, which the other two queries do not check.
                    ' CommsType 2 and the Panel.Type list fix which panels this location serves.
                    Sql = "SELECT Top 5 ServerPackage.* " & _
                         "FROM " & _
                         "ServerPackage WITH (READPAST) INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID INNER JOIN DeviceStatus WITH (NOLOCK) ON Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " & _
                         "WHERE " & _
                         "Site.PollingSuspended = 0 AND Panel.Deleted = 0 AND (ServerPackage.Status = 1 OR ServerPackage.Status = 30) AND " & _
                         "Panel.Site_ID = @Site_ID AND " & _
                         "Panel.CommsLocation = @ID AND (Panel.ID = @Master_ID OR Panel.CommsMasterPanel_ID = @Master_ID) AND " & _
                         "Panel.CommsType = 2  AND " & _
                         "(Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type Between 12 AND 14) AND " & _
                         "(DeviceStatus.Status = 0 OR (DeviceStatus.Status = 3 AND ServerPackage.RequestedAction = 62)) " & _
                         "ORDER BY " & _
                         "ServerPackage.[Priority], " & _
                         "ServerPackage.DateCreated "
                End If
            ' Elevator comms take panels reached over CommsType 1 at the given IP address, limited
            ' to panel types 13 and 14 and narrowed by the two integration flags.
            Case Enums.CommsType.VirtualElevator
                ' Both types are the fallback, so with neither flag set the filter still accepts
                ' 13 and 14. With one flag only that type is accepted, and with both the result
                ' equals the fallback.
                Dim integration As String = "(Panel.Type = 13 OR Panel.Type = 14)"
                If (SharedValues.isKONEIntegration AndAlso SharedValues.isTKEIntegration) Then
                    integration = "(Panel.Type = 13 OR Panel.Type = 14)"
                ElseIf (SharedValues.isKONEIntegration) Then
                    integration = "Panel.Type = 13"
                ElseIf (SharedValues.isTKEIntegration) Then
                    integration = "Panel.Type = 14"
                End If

                ' {0} receives the fixed IP filter and {1} the type filter. Unlike the other
                ' queries there is no wider Panel.Type list, so only the elevator types reach this
                ' comms object.
                Sql = String.Format("SELECT Top 5 ServerPackage.* " & _
                     "FROM " & _
                     "ServerPackage WITH (READPAST) INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID INNER JOIN DeviceStatus WITH (NOLOCK) ON Device_ID = Panel.ID " & _
                     "WHERE " & _
                     "(ServerPackage.Status = 1 OR ServerPackage.Status = 30) AND " & _
                     "{0} AND {1} AND " & _
                     "(DeviceStatus.Status = 0 OR (DeviceStatus.Status = 3 AND ServerPackage.RequestedAction = 62)) AND " & _
                     "Panel.CommsLocation = @ID " & _
                     "ORDER BY " & _
                     " ServerPackage.[Priority], " & _
                     "ServerPackage.DateCreated ",
                     "Panel.CommsType = 1 AND Panel.CommsIPAddress = @IP ", integration)
            ' Covers every remaining comms type.
            Case Else

                ' The IP filter is used only when IP is given and Site_ID is non-empty. Otherwise
                ' the query takes CommsType 0 panels, and @IP is still bound but not used. For
                ' example, an IP passed with an empty Site_ID still selects CommsType 0 panels.
                Sql = String.Format("SELECT Top 5 ServerPackage.* " & _
                     "FROM " & _
                     "ServerPackage WITH (READPAST) INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID INNER JOIN DeviceStatus WITH (NOLOCK) ON Device_ID = Panel.ID " & _
                     "WHERE " & _
                     "(ServerPackage.Status = 1 OR ServerPackage.Status = 30) AND " & _
                     "{0} AND " & _
                      "(Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12 OR Panel.Type = 18) AND " & _
                     "(DeviceStatus.Status = 0 OR (DeviceStatus.Status = 3 AND ServerPackage.RequestedAction = 62)) AND " & _
                     "Panel.CommsLocation = @ID " & _
                     "ORDER BY " & _
                     " ServerPackage.[Priority], " & _
                     "ServerPackage.DateCreated ", _
                     If(IP IsNot Nothing And Not Site_ID.Equals(Guid.Empty), "Panel.CommsType = 1 AND Panel.CommsIPAddress = @IP ", "Panel.CommsType = 0"))

        End Select

        ' Disposed in the Finally block, whether the pass ends normally or through the Catch.
        Dim PackagesDT As New DataTable
        Try
            ' The command is disposed as soon as the rows are copied into the table, so no command
            ' stays open during the slower panel traffic that follows.
            Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql)
                ' @ID is the comms object's ID, matched against Panel.CommsLocation in every
                ' query.
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                ' Bound for every query, as an empty string when IP is Nothing, so the parameter
                ' set does not depend on which query text was chosen.
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@IP", DAL.DbDataType.NVarChar, 50, If(IP, String.Empty)))
                ' Only the Reverse query refers to these two parameters.
                If (CommsObj.Type = Enums.CommsType.Reverse) Then
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, ipItem.Site_ID))
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Master_ID", DAL.DbDataType.UniqueIdentifier, 16, ipItem.Master_ID))
                End If

                ' The rows fetched here are a snapshot, so status changes made during this pass do
                ' not change the set the loop works through.
                DAL.Common.FillDataTable(cmd, PackagesDT)
            End Using

            ' Handles the fetched packages one at a time in the query's order. Each package that
            ' finds its panel ends at DonePackage, except on the changed-cards retry path, which
            ' uses Continue For.
            For Each Package As DataRow In PackagesDT.Rows

                Dim Answer As String = Nothing
                ' Assigned first, so that an exception anywhere in this package's handling makes
                ' the Catch mark this package, not the previous one, as failed.
                PackageID = Package("ID")
                Answer_pending = False
                ' Compared against PackageType enum members and against bare numeric literals in
                ' the branches that follow.
                Dim Action As Long = Package("RequestedAction")
                ToPanel_ID = Package("Panel_ID")
                ' Finds the target panel among the in-memory Panel objects, and the first match
                ' wins. Nothing leaves the row unprocessed and unchanged in the database.
                Dim ToPanel As Panel = Panels.FirstOrDefault(Function(p) p.ID = ToPanel_ID)

                If ToPanel IsNot Nothing Then
                    ' Opens the transport that the later commands use: a COM port at the panel's
                    ' speed, or a network port through the panel's parent. Other connection types
                    ' open nothing here.
                    Select Case ToPanel.ConnectionType
                        Case Enums.ConnectionType.COM
                            Commands.OpenComPort(ToPanel.Port, ToPanel.PortSpeed, ToPanel.Site_ID)
                        Case Enums.ConnectionType.NIC
                            Commands.OpenNICPort(ToPanel.IP, ToPanel.Site_ID, ToPanel.Port, ToPanel.Parent)
                    End Select
                    ' Starts as the row's Package text. Most branches pass it on as the payload,
                    ' while the upload branches reuse it as a working buffer.
                    Dim Package_string As String
                    ' A NULL Package column becomes an empty string, so the branches can test and
                    ' concatenate it without a DBNull check.
                    If (Not IsDBNull(Package("Package"))) Then
                        Package_string = Package("Package")
                    Else
                        Package_string = String.Empty
                    End If

                    ' Answer is overwritten by most status polls, so the stored value is only a
                    ' starting point.
                    If (Not IsDBNull(Package("Answer"))) Then
                        Answer = Package("Answer")
                    Else
                        Answer = String.Empty
                    End If

                    ' DateCreated is stored in UTC and converted to local time here so it can be
                    ' compared with Now in the one-minute freshness checks of the direct-control
                    ' actions.
                    Dim datecreated As Date = Utils.ConvertDateFromUTCDate(DirectCast(Package("DateCreated"), Date))
                    ' Kept as text because some actions carry a Guid in it (credential and user
                    ' IDs), while others use it as a panel address. Where it is used as a number,
                    ' VB's implicit conversion reads the text, so "512" compares equal to 512, and
                    ' &H2000 assigned to it is stored as "8192".
                    Dim MemoryLocation As String = If(IsDBNull(Package("MemoryLocation")), Nothing, Package("MemoryLocation"))
                    ' A NULL MemoryBank or MemoryAmount becomes 0. The changed-cards branch also
                    ' reuses MemoryBank as its retry counter.
                    Dim MemoryBank As Long = If(IsDBNull(Package("MemoryBank")), 0, Package("MemoryBank"))
                    Dim MemoryAmount As Long = If(IsDBNull(Package("MemoryAmount")), 0, Package("MemoryAmount"))
                    ' This is declared inside the loop and reset to False for each package, so
                    ' a branch that never assigns it leaves the package unsuccessful when
                    ' DonePackage reads it.
                    Dim cmd_success As Boolean = False
                    ' These three are output arguments filled by the package builder calls in the
                    ' card and group uploads.
                    Dim PackageLength As Integer
                    Dim PackageAddress As Long
                    Dim PackageBank As Integer

                    ' LockUnit at DonePackage runs whether or not Unlock succeeded. Only the retry
                    ' path in SETPANEL_UPLOADCHANGEDCARDS locks the unit on its own.
                    If ToPanel.Unlock() Then
                        Select Case Action

                            ' Triggers the card-count command and, on success, stores two numbers
                            ' built from the character codes of ToPanel.Serial, written as
                            ' "first,second".
                            Case Enums.PackageType.GETCARD_COUNT
                                cmd_success = Commands.TriggerCardCount(ToPanel.Serial, ToPanel.Password)
                                If (cmd_success) Then
                                    Dim proc_answer As String = String.Empty
                                    ' With extended memory each number takes three characters,
                                    ' read from the third down to the first and from the sixth
                                    ' down to the fourth. Otherwise each number takes two
                                    ' characters, and the later character always gives the high
                                    ' byte.
                                    If (ToPanel.ExtendedMemory) Then
                                        proc_answer = Utils.HexToDec(Hex(Utils.AscB(Mid(ToPanel.Serial, 3, 1))).PadLeft(2, "0") & _
                                                                     Hex(Utils.AscB(Mid(ToPanel.Serial, 2, 1))).PadLeft(2, "0") & _
                                                                     Hex(Utils.AscB(Mid(ToPanel.Serial, 1, 1))).PadLeft(2, "0")) & _
                                                        "," & Utils.HexToDec(Hex(Utils.AscB(Mid(ToPanel.Serial, 6, 1))).PadLeft(2, "0") & _
                                                                             Hex(Utils.AscB(Mid(ToPanel.Serial, 5, 1))).PadLeft(2, "0") & _
                                                                             Hex(Utils.AscB(Mid(ToPanel.Serial, 4, 1))).PadLeft(2, "0"))
                                    Else
                                        ' Each character code becomes two hex digits, high
                                        ' character first, and Utils.HexToDec turns the joined
                                        ' digits into a number. For example, code 0x34 at position
                                        ' 1 and 0x12 at position 2 give "1234", which is 4660.
                                        proc_answer = Utils.HexToDec(Hex(Utils.AscB(Mid(ToPanel.Serial, 2, 1))).PadLeft(2, "0") & _
                                                                     Hex(Utils.AscB(Mid(ToPanel.Serial, 1, 1))).PadLeft(2, "0")) & _
                                                         "," & Utils.HexToDec(Hex(Utils.AscB(Mid(ToPanel.Serial, 4, 1))).PadLeft(2, "0") & _
                                                                              Hex(Utils.AscB(Mid(ToPanel.Serial, 3, 1))).PadLeft(2, "0"))
                                    End If

                                    ' Only reached when the trigger succeeded, so a failed trigger
                                    ' leaves the stored count as it was.
                                    Status.UpdatePanelCardCount(ToPanel_ID, proc_answer)

                                End If
                            ' Package_string holds a one-letter mode: "D" deletes cards, while "U"
                            ' and "N" upload them. Any other value sends nothing and leaves
                            ' cmd_success False. DonePackage turns that into status 1, so the
                            ' package comes back on the next poll.
                            Case Enums.PackageType.SETPANEL_UPLOADCHANGEDCARDS

                                If (Package_string = "D" Or Package_string = "U" Or Package_string = "N") Then
                                    Dim is_delete As Boolean = (Package_string = "D")
                                    ' Builds the list of card records for this panel, passing
                                    ' MemoryLocation through. An empty list takes the
                                    ' credential-check path instead.
                                    Dim cards As List(Of String) = Credential.CreateUpdateCardArray(ToPanel, is_delete, CommsObj, MemoryLocation)
                                    If (cards.Count > 0) Then
                                        Dim card_pos As Integer = 0
                                        ' card_pos is changed only inside the builder calls, which
                                        ' receive it as an argument. The loop therefore ends when
                                        ' those calls move it past cards.Count, or when a send
                                        ' fails.
                                        Do While (card_pos <= cards.Count)
                                            ' The outputs are reset before each build, so a
                                            ' builder that produces nothing leaves Package_string
                                            ' Nothing, and the length check then skips the send.
                                            Package_string = Nothing
                                            PackageLength = 0
                                            PackageAddress = 0
                                            PackageBank = 0
                                            cmd_success = False

                                            If (is_delete) Then
                                                ' Delete packages are built with the comms object
                                                ' itself and update packages with its In17ByteMode
                                                ' flag, so the record layout follows the comms mode.
                                                Credential.CreateDelCardPackage(cards, card_pos, Package_string, PackageLength, PackageAddress, PackageBank, CommsObj)
                                            Else
                                                Credential.CreateUpdateCardPackage(cards, card_pos, Package_string, PackageLength, PackageAddress, PackageBank, False, CommsObj.In17ByteMode)
                                            End If

                                            ' Len of Nothing is 0 in VB, so an empty build is
                                            ' skipped without a null check.
                                            If (Len(Package_string) > 0) Then
                                                ' CInt(is_delete) gives -1 for True and 0 for False
                                                ' in VB, so delete chunks pass -1 as the first
                                                ' argument and update chunks pass 0.
                                                Credential.MakeCardPackage(CInt(is_delete), Package_string, PackageLength, PackageAddress, PackageBank, ToPanel.Serial, False)
                                                ' The package result is that of the last chunk sent.
                                                ' If every chunk succeeds, cmd_success ends True;
                                                ' the first failure stops the loop and leaves it
                                                ' False.
                                                cmd_success = PackagesComm.SendPackage(Package_string)

                                                If (Not cmd_success) Then
                                                    Exit Do
                                                End If

                                            End If
                                        Loop
                                    Else
                                        ' With no cards to send, MemoryLocation is treated as a
                                        ' credential ID. New Guid throws on text that is not a
                                        ' Guid, and the Catch then sets the package to status 20.
                                        If (Not String.IsNullOrWhiteSpace(MemoryLocation)) Then
                                            Using conn As DbConnection = DAL.Common.GetNewConnection()
                                            Using cmd As DbCommand = DAL.Common.GetNewCommand("SELECT Deleted FROM Credential WHERE ID = @ID", conn)
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, New Guid(MemoryLocation)))
                                                cmd.Connection.Open()
                                                Using rdr As DbDataReader = cmd.ExecuteReader()
                                                    If rdr.HasRows Then
                                                        rdr.Read()
                                                        ' A credential marked Deleted counts as done, so the
                                                        ' package ends at status 10. A missing row, or
                                                        ' Deleted = 0, leaves cmd_success False.
                                                        cmd_success = rdr("Deleted")
                                                    End If
                                                End Using
                                                cmd.Connection.Close()
                                            End Using
                                            End Using
                                        End If
                                        If (cmd_success) Then
                                            GoTo DonePackage
                                        Else
                                            ' Answer_pending is declared outside the package loop
                                            ' and reset for each package. Once set, it sends this
                                            ' package to status 20 instead of 1 if it reaches
                                            ' DonePackage.
                                            Answer_pending = True
                                            ' MemoryBank counts the retries. Starting from 0, the
                                            ' package is put back six times, storing 1 to 6. On
                                            ' the pass that reads 6 it goes to DonePackage and,
                                            ' with Answer_pending set, ends at status 20.
                                            If (MemoryBank > 5) Then
                                                GoTo DonePackage
                                            Else
                                                ' Stores the incremented count on the row itself, so
                                                ' it survives from one poll to the next.
                                                Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE ServerPackage SET MemoryBank = @TryCount WHERE ID = @Package_ID", DAL.Common.GetNewConnection())
                                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Package_ID", DAL.DbDataType.UniqueIdentifier, 16, PackageID))
                                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TryCount", DAL.DbDataType.Int, 4, MemoryBank + 1))
                                                    cmd.Connection.Open()
                                                    cmd.ExecuteNonQuery()
                                                    cmd.Connection.Close()
                                                End Using
                                                Commands.LockUnit(ToPanel.Serial)
                                                ' Skips DonePackage, so the row's status is not
                                                ' touched. It is still 1 or 30, and the selection
                                                ' query accepts both, so the package is tried again
                                                ' on a later pass.
                                                Continue For
                                            End If

                                        End If
                                    End If
                                End If
                            Case Enums.PackageType.SETPANEL_UPLOADALLCARDS
                                'Export Card List
                                Dim group_result As Boolean = False
                                ' Marks the row as in progress before the long upload. A failure
                                ' later ends at status 20, because this action is not one of the
                                ' two put back at DonePackage. A database error partway through
                                ' leaves it at 30, which the selection query still accepts.
                                UpdateServerPackageStatus(PackageID, 30)
                                Dim current_id As Integer
                                ' Passing Nothing as the location asks for the panel's whole card
                                ' list, unlike the changed-cards branch.
                                Dim cards As List(Of String) = Credential.CreateUpdateCardArray(ToPanel, False, CommsObj, Nothing)
                                If (cards.Count > 0) Then
                                    Dim card_pos As Integer = 0
                                    Do While (card_pos <= cards.Count)
                                        Package_string = Nothing
                                        PackageLength = 0
                                        PackageAddress = 0
                                        PackageBank = 0
                                        ' The first build uses a separate variable set to -1
                                        ' instead of card_pos, so card_pos is still 0 when the
                                        ' remaining chunks start. group_result then switches every
                                        ' later build to card_pos.
                                        If (group_result) Then
                                            Credential.CreateUpdateCardPackage(cards, card_pos, Package_string, PackageLength, PackageAddress, PackageBank, True, CommsObj.In17ByteMode)
                                        Else
                                            current_id = -1
                                            Credential.CreateUpdateCardPackage(cards, current_id, Package_string, PackageLength, PackageAddress, PackageBank, True, CommsObj.In17ByteMode)
                                            group_result = True
                                        End If

                                        If (Len(Package_string) > 0) Then

                                            ' Unlike the changed-cards path, every chunk here is
                                            ' wrapped with 0 as the first argument and True as the
                                            ' last.
                                            Credential.MakeCardPackage(0, Package_string, PackageLength, PackageAddress, PackageBank, ToPanel.Serial, True)
                                            ' The first failed send ends the upload, and
                                            ' cmd_success keeps that failure for DonePackage.
                                            cmd_success = PackagesComm.SendPackage(Package_string)
                                            If (Not cmd_success) Then
                                                Exit Do
                                            End If
                                        End If
                                    Loop
                                Else
                                    ' With no cards to send, the panel's list is cleared instead,
                                    ' using two delete-all packages.
                                    Dim proc_count As Integer = 0
                                    ' Pass 1 builds with -1 as the position and pass 2 with
                                    ' proc_count, which is 0. The loop stops early if either send
                                    ' fails.
                                    For current_pass = 1 To 2
                                        Package_string = Nothing
                                        PackageLength = 0
                                        PackageAddress = 0
                                        PackageBank = 0
                                        If (current_pass = 1) Then
                                            current_id = -1
                                            Credential.CreateDeleteAllCardPackage(current_id, Package_string, PackageLength, PackageAddress, PackageBank)
                                        Else
                                            Credential.CreateDeleteAllCardPackage(proc_count, Package_string, PackageLength, PackageAddress, PackageBank)
                                        End If

                                        If (Len(Package_string) > 0) Then
                                            Credential.MakeCardPackage(0, Package_string, PackageLength, PackageAddress, PackageBank, ToPanel.Serial, True)
                                            cmd_success = PackagesComm.SendPackage(Package_string)
                                            If (Not cmd_success) Then
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            ' A failed group update goes back to status 1 at DonePackage, because
                            ' Answer_pending is never set on this path, so the whole group is sent
                            ' again on the next poll.
                            Case Enums.PackageType.SETPANEL_GROUPUPDATE
                                Dim new_panel As Boolean = False
                                ' Status 30 marks the upload as in progress while the blocks are
                                ' sent.
                                UpdateServerPackageStatus(PackageID, 30)

                                ' Four panel types use the layout built by CreateElevGroupPackage.
                                ' All other types use the eight fixed blocks built by
                                ' CreateGroupPackage.
                                Select Case ToPanel.Type
                                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN, Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX
                                        new_panel = True
                                    Case Else
                                        new_panel = False
                                End Select
                                Dim abort_upload As Boolean = False
                                If (new_panel) Then
                                    Dim group_package As List(Of String) = Commands.LoadGroup(ToPanel_ID, new_panel)
                                    If (group_package.Count > 0) Then
                                        Dim intCurrAddress As Integer = 0
                                        ' MemoryLocation is a string, so the first block's address
                                        ' is stored as "8192" and read back as a number when the
                                        ' package is built.
                                        MemoryLocation = &H2000
                                        ' intCurrAddress changes only inside
                                        ' CreateElevGroupPackage. The loop ends when that call
                                        ' sets it negative, or when abort_upload stops it at the
                                        ' top of the next pass.
                                        Do While (intCurrAddress >= 0)
                                            If (abort_upload) Then
                                                cmd_success = False
                                                Exit Do
                                            End If
                                            Package_string = Nothing
                                            PackageLength = 0
                                            PackageAddress = 0
                                            ' The buffer and the two outputs are reset first, so
                                            ' each block starts empty.
                                            Commands.CreateElevGroupPackage(group_package, Package_string, PackageLength, PackageAddress, intCurrAddress)
                                            PackagesComm.MakeGroupPackage(ToPanel.Serial, Package_string, PackageLength, PackageAddress, MemoryLocation)
                                            Dim intRetry As Integer = 0
                                            cmd_success = False
                                            ' Up to four attempts per block. The result of
                                            ' Senddata is overwritten by CheckAck, so only an
                                            ' acknowledged block counts, and CancelPackage runs
                                            ' after each unacknowledged try.
                                            Do While Not cmd_success And intRetry < 4
                                                cmd_success = PackagesComm.Senddata(Package_string)
                                                cmd_success = PackagesComm.CheckAck()
                                                If Not cmd_success Then PackagesComm.CancelPackage()
                                                intRetry = intRetry + 1
                                                ' After the fourth failed try the block gives up.
                                                ' abort_upload then makes the outer loop set
                                                ' cmd_success False and leave at its next check.
                                                If intRetry = 4 AndAlso Not cmd_success Then abort_upload = True : Exit Do
                                            Loop
                                            ' The next address is &H2000 plus 40 for each unit of
                                            ' intCurrAddress. For example, intCurrAddress 3 gives
                                            ' 8192 + 120 = 8312.
                                            MemoryLocation = &H2000 + intCurrAddress * 40
                                        Loop
                                    End If
                                Else
                                    Dim group_package As List(Of String) = Commands.LoadGroup(ToPanel_ID, new_panel)
                                    If (group_package.Count > 0) Then
                                        abort_upload = False
                                        Dim intCurrAddress As Integer = 0
                                        ' Exactly eight blocks, numbered 0 to 7, each at &H2000 +
                                        ' n * 512: the first at 8192 and the last at 8192 + 3584 =
                                        ' 11776.
                                        Do While intCurrAddress <= 7
                                            If abort_upload Then cmd_success = False : Exit Do
                                            Commands.CreateGroupPackage(group_package, Package_string, PackageLength, PackageAddress, intCurrAddress)
                                            PackagesComm.MakeGroupPackage(ToPanel.Serial, Package_string, PackageLength, PackageAddress, &H2000 + intCurrAddress * 512)
                                            Dim intRetry As Integer = 0
                                            cmd_success = False
                                            ' The same four-attempt rule as the other layout. A
                                            ' block that fails four times stops the remaining
                                            ' blocks and leaves cmd_success False.
                                            Do While Not cmd_success And intRetry < 4
                                                cmd_success = PackagesComm.Senddata(Package_string)
                                                cmd_success = PackagesComm.CheckAck()
                                                If Not cmd_success Then PackagesComm.CancelPackage()
                                                intRetry = intRetry + 1
                                                If intRetry = 4 AndAlso Not cmd_success Then abort_upload = True : Exit Do
                                            Loop
                                            intCurrAddress = intCurrAddress + 1
                                        Loop
                                    End If
                                End If
                            ' These six actions rebuild the panel's time-zone data in order. The
                            ' steps are: decide whether today is a holiday, upload every schedule
                            ' in 672-character blocks, optionally zero the rest of that area, then
                            ' upload the active-zone maps, the first-person readers, the holiday
                            ' mode and the release flags. cmd_success after the branch reflects
                            ' only the last write.
                            Case Enums.PackageType.SETPANEL_TZ, Enums.PackageType.SETPANEL_ELVTZ, Enums.PackageType.SETPANEL_TZALL, Enums.PackageType.SETPANEL_ELVTZALL, Enums.PackageType.SETPANEL_TZALLDELETE, Enums.PackageType.SETPANEL_ELVTZALLDELETE

                                ' The package stays at status 30 while this runs, and a failure
                                ' ends it at 20.
                                UpdateServerPackageStatus(PackageID, 30)
                                Dim in_schedule As Boolean = False
                                Dim DoorMode As Integer
                                Dim FirmwareVersion As String = String.Empty
                                ' The firmware version comes from the same 4 bytes at &HFFE9 that
                                ' SETPANEL_Version stores. It is read here only to choose the
                                ' holiday query.
                                Status.PollEpromStatus(ToPanel.Serial, Package_string, &HFFE9, 4, 0, FirmwareVersion)
                                ' IsNumeric is tested first, so CDec never sees non-numeric text.
                                ' A firmware value such as "9.50" is at least 9.47 and takes the
                                ' query with date ranges, as does any comms object with IsDGA set.
                                If IsNumeric(FirmwareVersion) AndAlso (CDec(FirmwareVersion) >= 9.47 OrElse CommsObj.IsDGA) Then

                                    ' This form also matches holidays given as ranges, both
                                    ' one-off (between HolidayDate and HolidayEndDate) and yearly
                                    ' (month and day inside the range), as well as single-day and
                                    ' undated rows.
                                    Sql = "SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                          "WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @CurrentDate AND Holiday.RecurrenceMode = 0) OR " &
                                          "(DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CurrentDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CurrentDate) AND Holiday.RecurrenceMode = 1) OR " &
                                          "(Holiday.HolidayDate IS NULL) OR " &
                                          "(@CurrentDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate AND Holiday.RecurrenceMode = 0) OR " &
                                          "(DATEPART(MONTH, @CurrentDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) AND " &
                                          "DATEPART(DAY, @CurrentDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) "
                                Else
                                    ' The older form matches only single-day holidays with no end
                                    ' date, one-off or yearly, plus undated rows.
                                    Sql = "SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                          "WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @CurrentDate AND Holiday.RecurrenceMode = 0 AND Holiday.HolidayEndDate IS NULL) OR " &
                                          "(DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CurrentDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CurrentDate) AND Holiday.RecurrenceMode = 1 AND Holiday.HolidayEndDate IS NULL) OR " &
                                          "(Holiday.HolidayDate IS NULL)) "
                                End If

                                ' Starts as the server's local date and is replaced by the panel's
                                ' date when the panel is in another zone. It is used for the
                                ' holiday match and to pick the weekday schedule.
                                Dim current_date As Date = Now.Date
                                Using conn As DbConnection = DAL.Common.GetNewConnection()
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql, conn)
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel.Site_ID))
                                        ' TimeZone holds a system time-zone ID.
                                        ' FindSystemTimeZoneById throws for an unknown ID, which
                                        ' sends the package to the Catch and status 20.
                                        If (ToPanel.TimeZone <> TimeZoneInfo.Local.Id) Then
                                            Dim localdifference As TimeSpan = New TimeSpan()
                                            Dim new_zone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(ToPanel.TimeZone)
                                            If (new_zone IsNot Nothing) Then
                                                Dim proc_date As Date = TimeZoneInfo.ConvertTime(Now, new_zone)
                                                ' localdifference is the panel's wall clock minus
                                                ' the server's. For a server at 10:00 and a panel
                                                ' zone at 13:00 it is +3 hours, and Now plus that
                                                ' difference gives the panel's date.
                                                localdifference = proc_date.Subtract(Now)
                                                current_date = CDate(Format(Now.Add(localdifference).Date, "yyyy-MM-dd"))
                                            End If

                                            ' The date is passed as "yyyy-MM-dd" text to a
                                            ' DateTime parameter, so only the day reaches the
                                            ' query.
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CurrentDate", DAL.DbDataType.DateTime, 8, Format(Now.Add(localdifference).Date, "yyyy-MM-dd")))

                                        Else
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CurrentDate", DAL.DbDataType.DateTime, 8, Format(Now.Date, "yyyy-MM-dd")))
                                        End If
                                        conn.Open()
                                        Using rdr As DbDataReader = cmd.ExecuteReader()
                                            ' The first row with a HolidayDate wins and sets
                                            ' DoorMode to its HolidayType. The query has no ORDER
                                            ' BY, so when several rows match, which one applies is
                                            ' not fixed.
                                            If rdr.HasRows Then
                                                While rdr.Read()
                                                    If (Not IsDBNull(rdr("HolidayDate"))) Then
                                                        DoorMode = rdr("HolidayType")
                                                        in_schedule = True
                                                        Exit While
                                                    Else
                                                        ' Undated rows with RecurrenceMode 2 describe a
                                                        ' weekday in a given week of a month. Their date is
                                                        ' worked out for the coming occurrence and compared
                                                        ' with today, and other undated rows are ignored.
                                                        If (rdr("RecurrenceMode") = 2) Then
                                                            ' The year is this year unless the month has already
                                                            ' passed. In November, for example, a
                                                            ' RecurrenceMonth of 3 uses next year.
                                                            Dim new_year As Integer = (If((Now.Month <= rdr("RecurrenceMonth")), Now.Year, Now.Year + 1))
                                                            Dim new_date As Date = New Date(new_year, rdr("RecurrenceMonth"), 1)
                                                            ' Walks forward from the first of the month to the
                                                            ' first day matching RecurrenceDay, compared as a
                                                            ' DayOfWeek value with Sunday as 0.
                                                            If (new_date.DayOfWeek <> rdr("RecurrenceDay")) Then
                                                                Do Until new_date.DayOfWeek = rdr("RecurrenceDay")
                                                                    new_date = new_date.AddDays(1)
                                                                Loop
                                                            End If
                                                            ' Adds whole weeks: if the first matching day is the
                                                            ' 4th and RecurrenceWeek is 3, the result is the
                                                            ' 18th.
                                                            Dim intAdd As Object = 7 * (rdr("RecurrenceWeek") - 1)
                                                            new_date = new_date.AddDays(intAdd)
                                                            ' Week 5 means the last such weekday. If the first
                                                            ' match is the 6th, adding four weeks gives the
                                                            ' 34th, which falls in the next month, so seven days
                                                            ' are taken off to reach the 27th.
                                                            If (rdr("RecurrenceWeek") = 5 AndAlso new_date.Month <> rdr("RecurrenceMonth")) Then new_date = new_date.AddDays(-7)

                                                            ' current_date is the panel's date, so a recurring
                                                            ' holiday matches on the panel's day, not the
                                                            ' server's.
                                                            If (new_date = current_date) Then
                                                                DoorMode = rdr("HolidayType")
                                                                in_schedule = True
                                                                Exit While

                                                            End If
                                                        End If
                                                    End If
                                                End While
                                            End If
                                        End Using
                                        conn.Close()
                                    End Using
                                End Using

                                'Get Current door mode schedule
                                Sql = "SELECT Schedule.*, SiteTimeZones.TimeZoneNumber FROM [TimeZone] INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
                                   "LEFT JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID WHERE SiteTimeZones.Site_ID = @Site_ID AND [TimeZone].Type = 0 " & _
                                   "ORDER BY Schedule.TimeZone_ID"
                                ' Holds one row per time zone of the site, including zones with no
                                ' schedule row. Their time columns come back NULL and are sent as
                                ' zeros.
                                Dim ScheduleDT As New DataTable

                                Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql)
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel.Site_ID))
                                    DAL.Common.FillDataTable(cmd, ScheduleDT)
                                End Using

                                Dim abort_upload As Boolean = False
                                Dim currentcount As Integer = 0
                                ' Schedule blocks start at address &H2000, stored as the string
                                ' "8192".
                                MemoryLocation = &H2000

                                'Set Timezones
                                For Each Schedule As DataRow In ScheduleDT.Rows
                                    ' abort_upload is checked before each row, so once a block
                                    ' fails four times no more rows are added or sent.
                                    If (abort_upload) Then
                                        cmd_success = False
                                        Exit For
                                    Else
                                        currentcount = currentcount + 1
                                        Dim BoardSerial As String = Nothing
                                        ' Each time is packed as two BCD characters: hour + (hour
                                        ' \ 10) * 6 turns 13 into 19, which is &H13, and minute 45
                                        ' into 69, which is &H45. A NULL time becomes two zero
                                        ' characters. The same encoding repeats for all 20 times:
                                        ' start and stop for each weekday and for three holiday
                                        ' types.
                                        If Not IsDBNull(Schedule("MondayStart")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("MondayStart"))) + ((Val(DatePart("h", Schedule("MondayStart"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("MondayStart"))) + ((Val(DatePart("n", Schedule("MondayStart"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("MondayStop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("MondayStop"))) + ((Val(DatePart("h", Schedule("MondayStop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("MondayStop"))) + ((Val(DatePart("n", Schedule("MondayStop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("TuesdayStart")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("TuesdayStart"))) + ((Val(DatePart("h", Schedule("TuesdayStart"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("TuesdayStart"))) + ((Val(DatePart("n", Schedule("TuesdayStart"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("TuesdayStop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("TuesdayStop"))) + ((Val(DatePart("h", Schedule("TuesdayStop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("TuesdayStop"))) + ((Val(DatePart("n", Schedule("TuesdayStop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("WednesdayStart")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("WednesdayStart"))) + ((Val(DatePart("h", Schedule("WednesdayStart"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("WednesdayStart"))) + ((Val(DatePart("n", Schedule("WednesdayStart"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("WednesdayStop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("WednesdayStop"))) + ((Val(DatePart("h", Schedule("WednesdayStop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("WednesdayStop"))) + ((Val(DatePart("n", Schedule("WednesdayStop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("ThursdayStart")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("ThursdayStart"))) + ((Val(DatePart("h", Schedule("ThursdayStart"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("ThursdayStart"))) + ((Val(DatePart("n", Schedule("ThursdayStart"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("ThursdayStop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("ThursdayStop"))) + ((Val(DatePart("h", Schedule("ThursdayStop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("ThursdayStop"))) + ((Val(DatePart("n", Schedule("ThursdayStop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("FridayStart")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("FridayStart"))) + ((Val(DatePart("h", Schedule("FridayStart"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("FridayStart"))) + ((Val(DatePart("n", Schedule("FridayStart"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("FridayStop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("FridayStop"))) + ((Val(DatePart("h", Schedule("FridayStop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("FridayStop"))) + ((Val(DatePart("n", Schedule("FridayStop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("SaturdayStart")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("SaturdayStart"))) + ((Val(DatePart("h", Schedule("SaturdayStart"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("SaturdayStart"))) + ((Val(DatePart("n", Schedule("SaturdayStart"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("SaturdayStop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("SaturdayStop"))) + ((Val(DatePart("h", Schedule("SaturdayStop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("SaturdayStop"))) + ((Val(DatePart("n", Schedule("SaturdayStop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("SundayStart")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("SundayStart"))) + ((Val(DatePart("h", Schedule("SundayStart"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("SundayStart"))) + ((Val(DatePart("n", Schedule("SundayStart"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("SundayStop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("SundayStop"))) + ((Val(DatePart("h", Schedule("SundayStop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("SundayStop"))) + ((Val(DatePart("n", Schedule("SundayStop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("Holiday1Start")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("Holiday1Start"))) + ((Val(DatePart("h", Schedule("Holiday1Start"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("Holiday1Start"))) + ((Val(DatePart("n", Schedule("Holiday1Start"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("Holiday1Stop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("Holiday1Stop"))) + ((Val(DatePart("h", Schedule("Holiday1Stop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("Holiday1Stop"))) + ((Val(DatePart("n", Schedule("Holiday1Stop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("Holiday2Start")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("Holiday2Start"))) + ((Val(DatePart("h", Schedule("Holiday2Start"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("Holiday2Start"))) + ((Val(DatePart("n", Schedule("Holiday2Start"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("Holiday2Stop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("Holiday2Stop"))) + ((Val(DatePart("h", Schedule("Holiday2Stop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("Holiday2Stop"))) + ((Val(DatePart("n", Schedule("Holiday2Stop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("Holiday3Start")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("Holiday3Start"))) + ((Val(DatePart("h", Schedule("Holiday3Start"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("Holiday3Start"))) + ((Val(DatePart("n", Schedule("Holiday3Start"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If
                                        If Not IsDBNull(Schedule("Holiday3Stop")) Then
                                            Dim hour As Integer = Val(DatePart("h", Schedule("Holiday3Stop"))) + ((Val(DatePart("h", Schedule("Holiday3Stop"))) \ 10) * 6)
                                            Dim minute As Integer = Val(DatePart("n", Schedule("Holiday3Stop"))) + ((Val(DatePart("n", Schedule("Holiday3Stop"))) \ 10) * 6)
                                            BoardSerial = BoardSerial & ChrW(hour) & ChrW(minute)
                                        Else
                                            BoardSerial = BoardSerial & ChrW(&H0) & ChrW(&H0)
                                        End If

                                        ' Every row ends with its TimeZoneNumber and a zero
                                        ' character, so each row is 42 characters: 20 times of 2
                                        ' characters, plus 2.
                                        BoardSerial = BoardSerial & ChrW(CInt(Schedule("TimeZoneNumber"))) & ChrW(&H0)
                                        ' Rows are appended to the running buffer, which is sent
                                        ' and cleared whenever it reaches 672 characters.
                                        Package_string = Package_string & BoardSerial

                                        ' 672 is 16 rows of 42 characters, or 7 * 96, the block
                                        ' size used by every schedule upload in this branch.
                                        If Len(Package_string) = 672 Then
                                            PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, 2)
                                            Dim intRetry As Integer = 0
                                            cmd_success = False
                                            Do While Not cmd_success And intRetry < 4
                                                cmd_success = PackagesComm.Senddata(Package_string)
                                                cmd_success = PackagesComm.CheckAck()
                                                If cmd_success Then
                                                    ' The address moves on only after an acknowledged
                                                    ' block. MemoryLocation is text, and VB's + converts
                                                    ' it to a number before adding, so "8192" becomes
                                                    ' 8864.
                                                    MemoryLocation = MemoryLocation + (7 * 96)
                                                Else
                                                    PackagesComm.CancelPackage()
                                                End If
                                                ' Clearing the buffer after success lets the next 16
                                                ' rows start a fresh block. After a failure, the
                                                ' same 672 characters are sent again.
                                                If cmd_success Then Package_string = Nothing
                                                intRetry = intRetry + 1
                                                ' A fourth failure sets abort_upload, and the loop
                                                ' over rows stops at its next check.
                                                If intRetry = 4 AndAlso Not cmd_success Then abort_upload = True : Exit Do
                                            Loop
                                        End If
                                        ' Starting at 8192 and adding 672 per block, the address
                                        ' reaches exactly 18944 after 16 blocks. It then jumps 512
                                        ' further, to 19456, so the next block is written after
                                        ' that gap.
                                        If MemoryLocation = 18944 Then
                                            MemoryLocation = MemoryLocation + (2 * 256)
                                        End If
                                    End If
                                Next


                                ' After an aborted block nothing more is sent for this package,
                                ' and cmd_success stays False.
                                If Not abort_upload Then
                                    If (Len(Package_string) > 0) Then
                                        ' Adds the number of unused rows in the last block. With 5
                                        ' rows buffered, 210 / 42 = 5, so 11 is added.
                                        currentcount = currentcount + ((16 - (Len(Package_string) / (672 / 16))))
                                        ' Pads the last partial block with null characters to the
                                        ' full 672, so every schedule upload has the same size.
                                        Package_string = Package_string & StrDup(672 - Len(Package_string), vbNullChar)

                                        PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, 2)

                                        Dim intRetry As Integer = 0
                                        cmd_success = False
                                        Do While Not cmd_success And intRetry < 4
                                            cmd_success = False
                                            cmd_success = PackagesComm.Senddata(Package_string)
                                            cmd_success = PackagesComm.CheckAck()
                                            intRetry = intRetry + 1
                                            If cmd_success Then
                                                MemoryLocation = MemoryLocation + (7 * 96)
                                            Else
                                                PackagesComm.CancelPackage()
                                                cmd_success = False
                                                ' Only the fourth failed attempt sets abort_upload,
                                                ' which skips the clearing and every later upload.
                                                If intRetry = 4 Then abort_upload = True : Exit Do
                                            End If
                                            If cmd_success Then Package_string = Nothing
                                        Loop
                                    End If

                                    ' The same 18944 check as inside the loop, needed because the
                                    ' final block can also bring the address there.
                                    If MemoryLocation = 18944 Then
                                        MemoryLocation = MemoryLocation + (2 * 256)
                                    End If

                                    ' Only actions 56, 57, 74 and 75 clear the rest of the
                                    ' schedule area, and only while the address is still below
                                    ' &H7600. The text address is compared as a number.
                                    If (Action = 56 Or Action = 57 Or Action = 74 Or Action = 75) AndAlso MemoryLocation < &H7600 Then
                                        ' This counts the whole 672-byte zero blocks between
                                        ' MemoryLocation and &H7600 (30208). The \ operator
                                        ' truncates, so a partial block is left for the last
                                        ' upload below.
                                        Dim memleft As Integer = ((&H7600 - MemoryLocation) \ (7 * 96))
                                        ' Each pass writes one block of 672 zero characters at the
                                        ' current address. A block that fails all four tries does
                                        ' not stop the remaining blocks.
                                        For x = 1 To memleft
                                            Package_string = New String(ChrW(0), 7 * 96)
                                            currentcount = currentcount + 16
                                            PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, 2)

                                            Dim intRetry As Integer = 0
                                            cmd_success = False
                                            ' Up to four attempts per block, and the address
                                            ' advances only when the block is acknowledged.
                                            Do While Not cmd_success And intRetry < 4
                                                cmd_success = False
                                                cmd_success = PackagesComm.Senddata(Package_string)
                                                cmd_success = PackagesComm.CheckAck()
                                                intRetry = intRetry + 1
                                                If cmd_success Or cmd_success = 89 Then
                                                    MemoryLocation = MemoryLocation + (7 * 96)
                                                Else
                                                    PackagesComm.CancelPackage()
                                                    cmd_success = False
                                                End If
                                                If cmd_success Then Package_string = Nothing
                                            Loop
                                        Next
                                        ' Whatever gap is left below &H7600 is filled in one
                                        ' shorter upload. At 29696, for example, that is 512 zero
                                        ' characters.
                                        If MemoryLocation < &H7600 Then
                                            Package_string = New String(ChrW(0), &H7600 - MemoryLocation)
                                            currentcount = 512

                                            PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, 2)

                                            Dim intRetry As Integer = 0
                                            cmd_success = False
                                            Do While Not cmd_success And intRetry < 4
                                                cmd_success = False
                                                cmd_success = PackagesComm.Senddata(Package_string)
                                                cmd_success = PackagesComm.CheckAck()
                                                intRetry = intRetry + 1
                                                If Not (cmd_success Or cmd_success = 89) Then
                                                    PackagesComm.CancelPackage()
                                                    cmd_success = False
                                                End If
                                                If cmd_success Then Package_string = Nothing
                                            Loop

                                        End If
                                    End If

                                    ' Two 256-character maps of "0" and "1", one character per
                                    ' time-zone number starting at position 1. Package_string
                                    ' marks zones that are active right now. rightside1 marks
                                    ' active zones that have first-person-in readers on this
                                    ' panel.
                                    Package_string = New String("0"c, 256)
                                    Dim rightside1 As String = New String("0"c, 256)

                                    ' Unlike the earlier schedule query, this one drops
                                    ' default-off schedules. Because the WHERE clause tests a
                                    ' Schedule column, zones with no schedule row drop out, as
                                    ' they would with an inner join.
                                    Sql = "SELECT Schedule.*, SiteTimeZones.TimeZoneNumber FROM [TimeZone] INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
                                     "LEFT JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID WHERE SiteTimeZones.Site_ID = @Site_ID AND Schedule.IsDefaultOffSchedule = 0 AND [TimeZone].Type = 0 " & _
                                     "ORDER BY Schedule.TimeZone_ID"
                                    Dim schedule_dt As New DataTable
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql)
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel.Site_ID))
                                        DAL.Common.FillDataTable(cmd, schedule_dt)
                                    End Using

                                    Dim cur_hour As Integer
                                    Dim cur_minute As Integer
                                    Dim intLowHour As Integer
                                    Dim intLowMinute As Integer
                                    Dim intHighHour As Integer
                                    Dim intHighMinute As Integer
                                    For Each schedule As DataRow In schedule_dt.Rows

                                        ' The current hour and minute come from the panel's zone
                                        ' when it differs from the server's, and then they are
                                        ' that zone's wall-clock values.
                                        If ToPanel.TimeZone <> TimeZoneInfo.Local.Id Then
                                            Dim new_zone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(ToPanel.TimeZone)
                                            If new_zone IsNot Nothing Then
                                                Dim proc_date As Date = TimeZoneInfo.ConvertTime(Now, new_zone)
                                                Dim current_time As New TimeSpan()
                                                current_time = proc_date.Subtract(Now)
                                                ' The current time is taken from the panel zone's
                                                ' wall clock, so it stays within 0 to 23 hours and
                                                ' 0 to 59 minutes.
                                                cur_hour = proc_date.Hour
                                                cur_minute = proc_date.Minute
                                            End If
                                        Else
                                            cur_hour = Now.Hour
                                            cur_minute = Now.Minute
                                        End If

                                        ' On a holiday, the Holiday1, Holiday2 or Holiday3 times
                                        ' are used for DoorMode 0, 1 or 2. Any other DoorMode
                                        ' leaves the low and high values from the previous row, or
                                        ' zero on the first row.
                                        If in_schedule Then
                                            Select Case DoorMode
                                                Case 0
                                                    If Not IsDBNull(schedule("Holiday1Start")) Then
                                                        intLowHour = DatePart("h", schedule("Holiday1Start"))
                                                        intLowMinute = DatePart("n", schedule("Holiday1Start"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("Holiday1Stop")) Then
                                                        intHighHour = DatePart("h", schedule("Holiday1Stop"))
                                                        intHighMinute = DatePart("n", schedule("Holiday1Stop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case 1
                                                    If Not IsDBNull(schedule("Holiday2Start")) Then
                                                        intLowHour = DatePart("h", schedule("Holiday2Start"))
                                                        intLowMinute = DatePart("n", schedule("Holiday2Start"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("Holiday2Stop")) Then
                                                        intHighHour = DatePart("h", schedule("Holiday2Stop"))
                                                        intHighMinute = DatePart("n", schedule("Holiday2Stop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case 2
                                                    If Not IsDBNull(schedule("Holiday3Start")) Then
                                                        intLowHour = DatePart("h", schedule("Holiday3Start"))
                                                        intLowMinute = DatePart("n", schedule("Holiday3Start"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("Holiday3Stop")) Then
                                                        intHighHour = DatePart("h", schedule("Holiday3Stop"))
                                                        intHighMinute = DatePart("n", schedule("Holiday3Stop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                            End Select
                                        Else
                                            ' On other days the times for current_date's weekday
                                            ' are used, so the panel's date picks the day.
                                            Select Case current_date.DayOfWeek
                                                Case DayOfWeek.Sunday
                                                    If Not IsDBNull(schedule("SundayStart")) Then
                                                        intLowHour = DatePart("h", schedule("SundayStart"))
                                                        intLowMinute = DatePart("n", schedule("SundayStart"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("SundayStop")) Then
                                                        intHighHour = DatePart("h", schedule("SundayStop"))
                                                        intHighMinute = DatePart("n", schedule("SundayStop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case DayOfWeek.Monday
                                                    If Not IsDBNull(schedule("MondayStart")) Then
                                                        intLowHour = DatePart("h", schedule("MondayStart"))
                                                        intLowMinute = DatePart("n", schedule("MondayStart"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("MondayStop")) Then
                                                        intHighHour = DatePart("h", schedule("MondayStop"))
                                                        intHighMinute = DatePart("n", schedule("MondayStop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case DayOfWeek.Tuesday
                                                    If Not IsDBNull(schedule("TuesdayStart")) Then
                                                        intLowHour = DatePart("h", schedule("TuesdayStart"))
                                                        intLowMinute = DatePart("n", schedule("TuesdayStart"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("TuesdayStop")) Then
                                                        intHighHour = DatePart("h", schedule("TuesdayStop"))
                                                        intHighMinute = DatePart("n", schedule("TuesdayStop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case DayOfWeek.Wednesday
                                                    If Not IsDBNull(schedule("WednesdayStart")) Then
                                                        intLowHour = DatePart("h", schedule("WednesdayStart"))
                                                        intLowMinute = DatePart("n", schedule("WednesdayStart"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("WednesdayStop")) Then
                                                        intHighHour = DatePart("h", schedule("WednesdayStop"))
                                                        intHighMinute = DatePart("n", schedule("WednesdayStop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case DayOfWeek.Thursday
                                                    If Not IsDBNull(schedule("ThursdayStart")) Then
                                                        intLowHour = DatePart("h", schedule("ThursdayStart"))
                                                        intLowMinute = DatePart("n", schedule("ThursdayStart"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("ThursdayStop")) Then
                                                        intHighHour = DatePart("h", schedule("ThursdayStop"))
                                                        intHighMinute = DatePart("n", schedule("ThursdayStop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case DayOfWeek.Friday
                                                    If Not IsDBNull(schedule("FridayStart")) Then
                                                        intLowHour = DatePart("h", schedule("FridayStart"))
                                                        intLowMinute = DatePart("n", schedule("FridayStart"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("FridayStop")) Then
                                                        intHighHour = DatePart("h", schedule("FridayStop"))
                                                        intHighMinute = DatePart("n", schedule("FridayStop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                                Case DayOfWeek.Saturday
                                                    If Not IsDBNull(schedule("SaturdayStart")) Then
                                                        intLowHour = DatePart("h", schedule("SaturdayStart"))
                                                        intLowMinute = DatePart("n", schedule("SaturdayStart"))
                                                    Else
                                                        intLowHour = 0
                                                        intLowMinute = 0
                                                    End If
                                                    If Not IsDBNull(schedule("SaturdayStop")) Then
                                                        intHighHour = DatePart("h", schedule("SaturdayStop"))
                                                        intHighMinute = DatePart("n", schedule("SaturdayStop"))
                                                    Else
                                                        intHighHour = 0
                                                        intHighMinute = 0
                                                    End If
                                            End Select
                                        End If


                                        ' A window whose start and stop are both 00:00 counts as
                                        ' no window, and the zone's character stays "0".
                                        If (Not (intLowHour = 0 And intLowMinute = 0 And intHighHour = 0 And intHighMinute = 0)) Then
                                            ' A start later than the stop means the window crosses
                                            ' midnight. In VB, And binds tighter than Or, so each
                                            ' test reads as: hour greater, or hour equal with the
                                            ' minute compared.
                                            If (intLowHour > intHighHour Or intLowHour = intHighHour And intLowMinute > intHighMinute) Then
                                                ' In a midnight-crossing window the zone is on from
                                                ' the start time onward, or before the stop time.
                                                ' For 22:00 to 06:00, both 23:15 and 05:30 are on,
                                                ' and 12:00 is off.
                                                If (cur_hour > intLowHour Or cur_hour = intLowHour And cur_minute >= intLowMinute) Then
                                                    ' TimeZoneNumber is the 1-based position of the
                                                    ' zone's character, so it must be between 1 and 256
                                                    ' for the Mid statement.
                                                    Mid(Package_string, CInt(schedule("TimeZoneNumber")), 1) = CStr(1)

                                                    Sql = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount FROM FirstPersonIn " & _
                                                             "INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " & _
                                                             "WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND " & _
                                                             "Reader.Panel_ID = @Panel_ID "
                                                    Dim firstinDT As New DataTable
                                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql)
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DAL.DbDataType.UniqueIdentifier, 16, schedule("TimeZone_ID")))
                                                        DAL.Common.FillDataTable(cmd, firstinDT)
                                                    End Using
                                                    ' If any reader on this panel is set for
                                                    ' first-person-in in this zone, the zone moves from
                                                    ' the plain active map to rightside1.
                                                    If firstinDT.Rows(0)("FoundCount") > 0 Then
                                                        Mid(Package_string, CInt(schedule("TimeZoneNumber")), 1) = CStr(0)
                                                        Mid(rightside1, CInt(schedule("TimeZoneNumber")), 1) = CStr(1)
                                                    End If
                                                    firstinDT.Clear()
                                                ElseIf (cur_hour < intHighHour Or cur_hour = intHighHour And cur_minute < intHighMinute) Then
                                                    Mid(Package_string, CInt(schedule("TimeZoneNumber")), 1) = CStr(1)

                                                    Sql = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount FROM FirstPersonIn " & _
                                                             "INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " & _
                                                             "WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND " & _
                                                             "Reader.Panel_ID = @Panel_ID "
                                                    Dim firstinDT As New DataTable
                                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql)
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DAL.DbDataType.UniqueIdentifier, 16, schedule("TimeZone_ID")))
                                                        DAL.Common.FillDataTable(cmd, firstinDT)
                                                    End Using
                                                    If firstinDT.Rows(0)("FoundCount") > 0 Then
                                                        Mid(Package_string, CInt(schedule("TimeZoneNumber")), 1) = CStr(0)
                                                        Mid(rightside1, CInt(schedule("TimeZoneNumber")), 1) = CStr(1)
                                                    End If
                                                    firstinDT.Clear()
                                                End If
                                            Else
                                                ' A normal window is on strictly after its start and
                                                ' up to and including its stop. For 08:00 to 17:00,
                                                ' 08:00 itself is off and 17:00 is on.
                                                If (cur_hour > intLowHour Or cur_hour = intLowHour And cur_minute > intLowMinute) Then
                                                    If (cur_hour < intHighHour Or cur_hour = intHighHour And cur_minute <= intHighMinute) Then
                                                        Mid(Package_string, CInt(schedule("TimeZoneNumber")), 1) = CStr(1)

                                                        Sql = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount FROM FirstPersonIn " & _
                                                                 "INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " & _
                                                                 "WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND " & _
                                                                 "Reader.Panel_ID = @Panel_ID "
                                                        Dim firstinDT As New DataTable
                                                        Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql)
                                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DAL.DbDataType.UniqueIdentifier, 16, schedule("TimeZone_ID")))
                                                            DAL.Common.FillDataTable(cmd, firstinDT)
                                                        End Using
                                                        If firstinDT.Rows(0)("FoundCount") > 0 Then
                                                            Mid(Package_string, CInt(schedule("TimeZoneNumber")), 1) = CStr(0)
                                                            Mid(rightside1, CInt(schedule("TimeZoneNumber")), 1) = CStr(1)
                                                        End If
                                                        firstinDT.Clear()
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Next

                                    Dim proc_data As String
                                    Dim proc_numb As Integer
                                    ' Actions 40, 46, 74 and 75 skip uploading the active-zone
                                    ' map. The first-person map is sent for every action in this
                                    ' branch.
                                    If Not (Action = 40 Or Action = 46 Or Action = 74 Or Action = 75) Then
                                        proc_data = Nothing
                                        proc_numb = 0

                                        ' Packs the 256 characters into 32 bytes, 8 at a time.
                                        ' Within each group the first character is bit 0 and the
                                        ' eighth is bit 7, so "10100000" becomes 1 + 4 = 5.
                                        For cur_bank = 1 To &H20
                                            Dim proc_byte As String = Mid(Package_string, 1, 8)
                                            proc_numb = 0
                                            For y = 1 To 8
                                                If CDbl(Mid(proc_byte, y, 1)) = 1 Then
                                                    proc_numb = proc_numb Or CInt((2 ^ (y - 1)))
                                                End If
                                            Next
                                            proc_data = proc_data & ChrW(proc_numb)
                                            ' Drops the eight characters just packed, so the next
                                            ' group starts at position 1.
                                            Package_string = Mid(Package_string, 9)
                                        Next
                                        Package_string = proc_data
                                        ' The active-zone map goes to address &H200 in bank 2.
                                        PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H200, 2)
                                        Dim intRetry As Integer = 0
                                        cmd_success = False
                                        ' Up to four tries. A map that is never acknowledged
                                        ' leaves cmd_success False but does not stop the later
                                        ' uploads.
                                        Do While Not cmd_success And intRetry < 4
                                            cmd_success = PackagesComm.Senddata(Package_string)
                                            cmd_success = PackagesComm.CheckAck()
                                            If Not cmd_success Then PackagesComm.CancelPackage()
                                            If cmd_success Then Package_string = Nothing
                                            intRetry = intRetry + 1
                                        Loop
                                    End If

                                    proc_data = Nothing
                                    proc_numb = 0

                                    For cur_bank = 1 To &H20
                                        Dim proc_byte As String = Mid(rightside1, 1, 8)
                                        proc_numb = 0
                                        For y = 1 To 8
                                            If CDbl(Mid(proc_byte, y, 1)) = 1 Then
                                                proc_numb = proc_numb Or CInt((2 ^ (y - 1)))
                                            End If
                                        Next
                                        proc_data = proc_data & ChrW(proc_numb)
                                        rightside1 = Mid(rightside1, 9)
                                    Next
                                    rightside1 = proc_data

                                    ' The first-person map goes to &H300 in bank 2, with the same
                                    ' packing and the same four-try rule.
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, rightside1, &H300, 2)
                                    Dim intRetry1 As Integer = 0
                                    cmd_success = False
                                    Do While Not cmd_success And intRetry1 < 4
                                        cmd_success = PackagesComm.Senddata(rightside1)
                                        cmd_success = PackagesComm.CheckAck()
                                        If Not cmd_success Then PackagesComm.CancelPackage()
                                        If cmd_success Then rightside1 = Nothing
                                        intRetry1 = intRetry1 + 1
                                    Loop

                                    'First person in readers per time zone
                                    Sql = "SELECT SiteTimeZones.TimeZoneNumber, SiteTimeZones.TimeZone_ID FROM SiteTimeZones INNER JOIN Panel ON Panel.Site_ID = SiteTimeZones.Site_ID " & _
                                          "INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID WHERE SiteTimeZones.Site_ID = @Site_ID AND Panel.ID = @Panel_ID AND [TimeZone].Type = 0 " & _
                                          "ORDER BY SiteTimeZones.TimeZoneNumber"
                                    Dim zones_dt As New DataTable
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql)
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel.Site_ID))
                                        DAL.Common.FillDataTable(cmd, zones_dt)
                                    End Using
                                    ' One byte per time-zone number, all starting at zero, so
                                    ' zones with no first-person readers stay 0.
                                    Package_string = New String(ChrW(0), 255)
                                    For Each zone As DataRow In zones_dt.Rows
                                        Dim readers_sql As String = "SELECT Reader.Number FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " & _
                                                                    "INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = FirstPersonIn.TimeZone_ID INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID " & _
                                                                    "WHERE Reader.Panel_ID = @Panel_ID AND SiteTimeZones.Site_ID = @Site_ID AND SiteTimeZones.TimeZone_ID = @TimeZone_ID AND [TimeZone].Type = 0 " & _
                                                                    "ORDER BY SiteTimeZones.TimeZoneNumber, Reader.Number "
                                        Dim reader_bits As String = Nothing
                                        Dim readers_dt As New DataTable
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand(readers_sql)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel.Site_ID))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DAL.DbDataType.UniqueIdentifier, 16, zone("TimeZone_ID")))
                                            DAL.Common.FillDataTable(cmd, readers_dt)
                                        End Using
                                        ' Reader 1 sets the rightmost character and reader 8 the
                                        ' leftmost, and reader numbers outside 1 to 8 are ignored.
                                        ' Utils.calcbin2den then turns the string into the zone's
                                        ' byte.
                                        reader_bits = "00000000"
                                        For Each reader As DataRow In readers_dt.Rows
                                            Select Case reader("Number")
                                                Case 1
                                                    Mid(reader_bits, 8, 1) = "1"
                                                Case 2
                                                    Mid(reader_bits, 7, 1) = "1"
                                                Case 3
                                                    Mid(reader_bits, 6, 1) = "1"
                                                Case 4
                                                    Mid(reader_bits, 5, 1) = "1"
                                                Case 5
                                                    Mid(reader_bits, 4, 1) = "1"
                                                Case 6
                                                    Mid(reader_bits, 3, 1) = "1"
                                                Case 7
                                                    Mid(reader_bits, 2, 1) = "1"
                                                Case 8
                                                    Mid(reader_bits, 1, 1) = "1"
                                            End Select
                                        Next
                                        Mid(Package_string, CInt(zone("TimeZoneNumber")), 1) = ChrW(CInt(Utils.calcbin2den(reader_bits)))
                                        readers_dt = Nothing
                                    Next
                                    zones_dt = Nothing
                                    ' The per-zone reader bytes go to &H400 in bank 2, with the
                                    ' same four-try rule.
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H400, 2)
                                    Dim intRetry2 As Integer = 0
                                    cmd_success = False
                                    Do While Not cmd_success And intRetry2 < 4
                                        cmd_success = PackagesComm.Senddata(Package_string)
                                        cmd_success = PackagesComm.CheckAck()
                                        If Not cmd_success Then PackagesComm.CancelPackage()
                                        If cmd_success Then Package_string = Nothing
                                        intRetry2 = intRetry2 + 1
                                    Loop

                                    'Load Links
                                    If in_schedule Then
                                        ' The holiday's DoorMode, or 0 on a normal day, is written
                                        ' as a single byte to &H65 in bank 0. The JumperSettings
                                        ' branch reads the same address and treats 1 as a holiday.
                                        Package_string = ChrW(DoorMode)
                                    Else
                                        Package_string = ChrW(CInt("0"))
                                    End If
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H65, 0)
                                    ' Sent once with SendPackage, not through the four-try loop; a
                                    ' failure only cancels the package.
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                    If Not cmd_success Then PackagesComm.CancelPackage()


                                    ' One flag per time-zone number, "1" by default. Zones whose
                                    ' GlobalMessage is False are set to "0" by the query loop that
                                    ' follows.
                                    Dim releaseTimes As String = New String("1"c, 256)

                                    'Load Timezone start and Stop Variables
                                    Using conn As DbConnection = DAL.Common.GetNewConnection()
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber, [TimeZone].GlobalMessage FROM [TimeZone] INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
                                                                                          "WHERE SiteTimeZones.Site_ID = @Site_ID AND [TimeZone].Type = 0 ORDER BY SiteTimeZones.TimeZoneNumber ", conn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel.Site_ID))
                                            conn.Open()
                                            Using rdr As DbDataReader = cmd.ExecuteReader()
                                                If rdr.HasRows Then
                                                    While rdr.Read()
                                                        If (rdr("GlobalMessage") = False) Then
                                                            Mid(releaseTimes, CInt(rdr("TimeZoneNumber")), 1) = "0"

                                                        End If
                                                    End While
                                                End If

                                            End Using
                                            conn.Close()
                                        End Using
                                    End Using

                                    Package_string = ""
                                    ' Each 8-character group is reversed before conversion, so the
                                    ' zone at the group's first position ends up at the other end
                                    ' of the string passed to Utils.calcbin2den. The 32 groups
                                    ' give 32 bytes for &H950.
                                    For x = 1 To 256 Step 8
                                        Package_string = Package_string & ChrW(Utils.calcbin2den(StrReverse(Mid(releaseTimes, x, 8))))
                                    Next
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H950, 0)
                                    ' This last send decides the branch's result, because each
                                    ' earlier upload overwrote cmd_success.
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                    If Not cmd_success Then PackagesComm.CancelPackage()
                                End If

                            ' For one panel type, the serialized configuration command is also
                            ' queued on the panel's parent before the memory write.
                            Case Enums.PackageType.Arm_Partition, Enums.PackageType.Disarm_Partition, Enums.PackageType.Arm_Area, Enums.PackageType.Disarm_Area
                                If (ToPanel.Type = Enums.PanelType.CA150EVTX) Then
                                    ToPanel.Parent.AddToTKEMsgQueue(New TKEESConfigurationCommand(ToPanel).XSerialize())
                                End If
                                ' Package_string, MemoryLocation and MemoryBank come straight from
                                ' the row, so the stored package is written as it is.
                                PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                cmd_success = PackagesComm.SendPackage(Package_string)
                            ' Plain memory writes taken from the row, with extra checks for some
                            ' action numbers.
                            Case 0 To 4, 7, 10 To 15, 18, 22 To 33, 24, 23, 60
                                ' Kept because the action-7 conversion replaces Package_string,
                                ' and the timed-unlock code reads the first two raw characters.
                                Dim original_package As String = Package_string
                                ' An action-7 write to address 512 whose text is longer than
                                ' MemoryAmount is a 256-character bit string. It is packed into 32
                                ' bytes, reversing each group of 8 before conversion as the
                                ' release-flag upload does.
                                If (Action = 7 AndAlso MemoryLocation = "512" AndAlso Package_string.Length > MemoryAmount) Then
                                    Dim link_data As String = String.Empty
                                    For bit_pos = 1 To 256 Step 8
                                        link_data = link_data & ChrW(Utils.calcbin2den(StrReverse(Mid(Package_string, bit_pos, 8))))
                                    Next
                                    Package_string = link_data
                                End If
                                ' Four panel types follow the first set of rules, and every other
                                ' type follows the second.
                                Select Case ToPanel.Type
                                    Case Enums.PanelType.EC1000, Enums.PanelType.EC2000, Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX
                                        Select Case Action
                                            Case 0 To 4
                                                ' Actions 0 to 4 are sent only when DateCreated is
                                                ' within one minute either side of now. An older or
                                                ' future-dated row sends nothing and ends with
                                                ' status 20. Action 7 has no time limit for these
                                                ' types.
                                                If (datecreated > Now.AddMinutes(-1)) Then
                                                    If (datecreated < Now.AddMinutes(1)) Then
                                                        PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                                        cmd_success = PackagesComm.SendPackage(Package_string)
                                                        If (cmd_success) Then
                                                            Dim status_package As String = Nothing
                                                            ' After a successful write, a second package of type
                                                            ' AUXOUTPUT_UPDATESTATUS is built for this panel.
                                                            ' DonePackage always counts that type as successful.
                                                            PackagesComm.CreatePackage(Enums.PackageType.AUXOUTPUT_UPDATESTATUS, &H301, 0, 2, status_package, "b`", ToPanel_ID, ToPanel.Site_ID)
                                                            ' For action 1 at addresses &H600 to &H64E, each
                                                            ' 2-byte slot is one floor. &H604 gives (4 / 2) + 1
                                                            ' = 3, and the range covers floors 1 to 40.
                                                            If (cmd_success AndAlso Action = 1 AndAlso (MemoryLocation >= &H600 AndAlso MemoryLocation <= &H64E)) Then
                                                                Dim link As Integer = ((MemoryLocation - &H600) / 2) + 1
                                                                ' The unlock time in minutes comes from the first
                                                                ' two raw characters, with the second as the high
                                                                ' part. Only the low part is padded: codes 0x1E then
                                                                ' 0x00 give "0" & "1E" = "01E", which is 30.
                                                                Dim hex_unlock As String = Hex(Utils.AscB(Mid(original_package, 2, 1))) & Hex(Utils.AscB(Mid(original_package, 1, 1))).PadLeft(2, "0")

                                                                Dim int_unlock As Integer = Convert.ToInt32(Utils.HexToDecimal(hex_unlock))
                                                                Dim current_utc As Date = DateTime.UtcNow
                                                                ' TimedUnlock is stored in UTC, counted from the
                                                                ' moment of the write.
                                                                Dim unlockuntil As Date = current_utc.AddMinutes(int_unlock)
                                                                ' The floor's device is found through the bank
                                                                ' served by this panel's ECU, matching the floor
                                                                ' number to the slot.
                                                                Dim sql_statement = "UPDATE DeviceStatus SET TimedUnlock = @UnlockTime " & _
                                                                                    "WHERE Device_ID = (" & _
                                                                                    "SELECT ID FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID " & _
                                                                                    "WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Floor_Number)"

                                                                Using conn As DbConnection = DAL.Common.GetNewConnection()
                                                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(sql_statement, conn)
                                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@UnlockTime", DAL.DbDataType.DateTime, 8, unlockuntil))
                                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DAL.DbDataType.Int, 4, link))
                                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                                                        conn.Open()
                                                                        cmd.ExecuteNonQuery()
                                                                        conn.Close()
                                                                    End Using
                                                                End Using

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Case Else
                                                PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                                cmd_success = PackagesComm.SendPackage(Package_string)
                                        End Select
                                    Case Else
                                        Select Case Action
                                            Case 0 To 4, 7
                                                ' For these types, actions 0 to 4 and 7 are all
                                                ' limited to one minute either side of DateCreated,
                                                ' and a stale row sets cmd_success False explicitly.
                                                If (datecreated > Now.AddMinutes(-1) AndAlso datecreated < Now.AddMinutes(1)) Then
                                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                                    ' For action 1 at &H6F0 to &H6FE, each 2-byte slot
                                                    ' is a door. &H6F6 gives (6 / 2) + 1 = 4, and the
                                                    ' range covers doors 1 to 8.
                                                    If (cmd_success AndAlso Action = 1 AndAlso (MemoryLocation >= &H6F0 AndAlso MemoryLocation <= &H6FE)) Then
                                                        Dim link As Integer = ((MemoryLocation - &H6F0) / 2) + 1
                                                        Dim hex_unlock As String = Hex(Utils.AscB(Mid(original_package, 2, 1))) & Hex(Utils.AscB(Mid(original_package, 1, 1))).PadLeft(2, "0")

                                                        Dim int_unlock As Integer = Convert.ToInt32(Utils.HexToDecimal(hex_unlock))
                                                        Dim current_utc As Date = DateTime.UtcNow
                                                        Dim unlockuntil As Date = current_utc.AddMinutes(int_unlock)
                                                        ' Here the device is the door with that number on
                                                        ' this panel.
                                                        Dim sql_statement = "UPDATE DeviceStatus SET TimedUnlock = @UnlockTime " & _
                                                                            "WHERE Device_ID = (" & _
                                                                            "SELECT ID FROM Door WHERE Number = @Door_Number AND Panel_ID = @Panel_ID)"


                                                        Using conn As DbConnection = DAL.Common.GetNewConnection()
                                                            Using cmd As DbCommand = DAL.Common.GetNewCommand(sql_statement, conn)
                                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@UnlockTime", DAL.DbDataType.DateTime, 8, unlockuntil))
                                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Door_Number", DAL.DbDataType.Int, 4, link))
                                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                                                conn.Open()
                                                                cmd.ExecuteNonQuery()
                                                                conn.Close()
                                                            End Using
                                                        End Using
                                                    End If
                                                Else
                                                    cmd_success = False
                                                End If
                                            Case Else
                                                PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                                cmd_success = PackagesComm.SendPackage(Package_string)
                                        End Select
                                End Select
                            Case Enums.PackageType.SETPANEL_DOORTIMER1, Enums.PackageType.SETPANEL_DOORTIMER2, Enums.PackageType.SETPANEL_DOORTIMER3, Enums.PackageType.SETPANEL_DOORTIMER4, Enums.PackageType.SETPANEL_DOORTIMER5
                                PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                cmd_success = PackagesComm.SendPackage(Package_string)
                            Case Enums.PackageType.SETPANEL_NEWPASSWORD
                                PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                cmd_success = PackagesComm.SendPackage(Package_string)
                                ' A second write, to &H500, follows only after a successful write
                                ' to &H508 (1288). Package_string is read again from the row, so
                                ' the second upload starts from the stored text and not from what
                                ' the first upload left in the variable.
                                If (cmd_success And MemoryLocation = &H508) Then
                                    If (Not IsDBNull(Package("Package"))) Then
                                        Package_string = Package("Package")
                                    Else
                                        Package_string = ""
                                    End If
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H500, MemoryBank)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                End If
                            Case Enums.PackageType.DOOR_STATUS
                                'Door Status
                                cmd_success = Status.PollDoorStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)
                                ' The door status is stored only after a successful poll.
                                If (cmd_success) Then
                                    Status.UpdateDoorStatus(ToPanel_ID, Answer)
                                End If
                            Case Enums.PackageType.READERACCESS_STATUS
                                'Door Access Mode Status
                                Answer = Nothing
                                cmd_success = Status.PollreaderaccessStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)
                                ' The reader mode is stored with whatever Answer holds, whether or
                                ' not the poll succeeded. Answer is set to Nothing first, so no
                                ' earlier value is stored.
                                Status.UpdateReaderMode(ToPanel_ID, Answer)

                            Case Enums.PackageType.AUXOUTPUT_STATUS
                                'AUX Status
                                If (MemoryLocation = &H396) Then
                                    cmd_success = Status.PollAuxOutputStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer, ToPanel.Type)
                                    Status.UpdateFloorStatus(ToPanel_ID, Answer)
                                Else
                                    Dim StatusAnswer2 As String = Nothing
                                    cmd_success = Status.PollAuxOutputStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer, ToPanel.Type)
                                    cmd_success = Status.PollAuxOutputStatus(ToPanel.Serial, Package_string, &H6B4, MemoryAmount, MemoryBank, StatusAnswer2, ToPanel.Type)

                                    Answer = Answer & StatusAnswer2
                                    Status.UpdateAuxOutputStatus(ToPanel_ID, Answer)
                                End If
                            Case Enums.PackageType.IOCBOUTPUT_STATUS
                                'IOCB output status
                                cmd_success = Status.PollIOCBOutputStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)
                                ' The output branch passes 0 and Nothing, while the input branch
                                ' passes 1 with its extra answer.
                                Status.UpdateIOCBStatus(ToPanel_ID, Answer, 0, Nothing)
                            Case Enums.PackageType.AUXINPUT_STATUS, Enums.PackageType.SUPERINPUT_STATUS
                                If (Action = Enums.PackageType.SUPERINPUT_STATUS) Then
                                    Select Case ToPanel.Type
                                        Case Enums.PanelType.CA200

                                        Case Enums.PanelType.CA100

                                    End Select
                                Else
                                    Select Case ToPanel.Type
                                        Case Enums.PanelType.CA200

                                        Case Enums.PanelType.CA100

                                    End Select
                                End If
                                ' Both read the inputs at the package's address into their status, as AI_STATUS does.
                                cmd_success = Status.PollSIStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer, False)
                                Status.UpdateInputStatus(ToPanel_ID, Answer)
                            Case Enums.PackageType.AI_STATUS
                                'Input status
                                cmd_success = Status.PollSIStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer, False)
                                Status.UpdateInputStatus(ToPanel_ID, Answer)
                            Case Enums.PackageType.IOCBINPUT_STATUS
                                Dim MalfunctionAns As String = Nothing
                                Dim EFMAns As String = Nothing
                                ' Reads &H40 bytes at &H2550 into EFMAns, then the IOCB inputs.
                                ' Only the second read decides the package, and both answers are
                                ' stored together.
                                cmd_success = Status.PollSIStatus(ToPanel.Serial, MalfunctionAns, &H2550, &H40, 0, EFMAns, False)
                                cmd_success = Status.PollIOCBInputStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)
                                Status.UpdateIOCBStatus(ToPanel_ID, Answer, 1, EFMAns)
                            ' System inputs are polled, but nothing is written to the database.
                            Case Enums.PackageType.SI_STATUS
                                'System Input status
                                cmd_success = Status.PollSIStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer, False)

                            Case Enums.PackageType.TZ_STATUS
                                'TimeZone Status
                                cmd_success = Status.PollTZStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)
                                Status.UpdateTZStatus(ToPanel_ID, Answer)

                            Case Enums.PackageType.RESETAP_STATUS
                                cmd_success = Commands.ResetAnitPass(ToPanel.Serial, Package_string)
                            Case Enums.PackageType.PULSE_IOCBOUTPUT

                                ' Pulse and floor commands run only for rows created within the
                                ' last minute. Unlike the memory-write actions there is no upper
                                ' bound, so a future-dated row still runs.
                                If (datecreated > Now.AddMinutes(-1)) Then
                                    cmd_success = Status.PulseIOCBOutput(ToPanel.Serial, Package_string, MemoryAmount)
                                Else
                                    cmd_success = False
                                End If

                            Case Enums.PackageType.ELV_FLOOR_SECURE
                                If (datecreated > Now.AddMinutes(-1)) Then
                                    cmd_success = Commands.ElevatorFloorControl(ToPanel.Serial, Package_string, MemoryAmount, True)
                                Else
                                    cmd_success = False
                                End If
                            Case Enums.PackageType.ELV_FLOOR_UNSECURE
                                If (datecreated > Now.AddMinutes(-1)) Then
                                    cmd_success = Commands.ElevatorFloorControl(ToPanel.Serial, Package_string, MemoryAmount, False)
                                Else
                                    cmd_success = False
                                End If
                            Case Enums.PackageType.TOGGLE_TZON
                                ' Both time-zone toggles pass the panel type as an Integer, and
                                ' the last argument selects on or off.
                                cmd_success = Commands.ToggleTZ(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer, CInt(ToPanel.Type), True)
                            Case Enums.PackageType.TOGGLE_TZOFF
                                cmd_success = Commands.ToggleTZ(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer, CInt(ToPanel.Type), False)
                            Case Enums.PackageType.TOGGLE_LDON
                                cmd_success = Commands.ToggleLD(ToPanel.Serial, Package_string, True)
                                ' After a successful toggle, the panel's DeviceStatus.ArmedStatus
                                ' is set: 2 after turning on, 3 after turning off.
                                If (cmd_success) Then
                                    Using conn As DbConnection = DAL.Common.GetNewConnection()
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 2 WHERE Device_ID = @Panel_ID ", conn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                            conn.Open()
                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                                End If
                            Case Enums.PackageType.TOGGLE_LDOFF
                                cmd_success = Commands.ToggleLD(ToPanel.Serial, Package_string, False)
                                If (cmd_success) Then
                                    Using conn As DbConnection = DAL.Common.GetNewConnection()
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 3 WHERE Device_ID = @Panel_ID ", conn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                            conn.Open()
                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                                End If
                            Case Enums.PackageType.SETPANEL_TIME
                                'Clock Synchronization
                                Dim EngDate As Date = Now
                                Dim changedate As String = Nothing
                                ' Six zero characters are sent when the zone has no
                                ' daylight-saving rule covering the current date.
                                Dim buff As String = New String(ChrW(0), 6)
                                ' An unknown TimeZone ID makes FindSystemTimeZoneById throw, which
                                ' ends in the Catch with status 20.
                                Dim Zone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(ToPanel.TimeZone)
                                If (Zone IsNot Nothing) Then
                                    EngDate = TimeZoneInfo.ConvertTime(Now, Zone)
                                    If (Zone.SupportsDaylightSavingTime) Then
                                        Dim timeRule As TimeZoneInfo.AdjustmentRule = _
                                            Zone.GetAdjustmentRules().FirstOrDefault(Function(tzr) tzr.DateStart < EngDate And tzr.DateEnd > EngDate)
                                        If (timeRule IsNot Nothing) Then
                                            ' Each transition uses this year, unless its month has
                                            ' already passed, in which case it uses next year. In
                                            ' November, for example, a March transition is taken
                                            ' for the following year.
                                            Dim Dst_Start As Date = GetAdjustmentDate(timeRule.DaylightTransitionStart, If(EngDate.Month > timeRule.DaylightTransitionStart.Month, EngDate.Year + 1, EngDate.Year))
                                            ' Day, month and two-digit year are each formatted as
                                            ' decimal digits and passed through Utils.HexToDec,
                                            ' the same conversion used for the clock bytes.
                                            changedate = ChrW(Utils.HexToDec(Format(Dst_Start, "dd"))) & ChrW(Utils.HexToDec(Format(Dst_Start, "MM"))) & ChrW(Utils.HexToDec(Format(Dst_Start, "yy")))
                                            Dim Dst_End As Date = GetAdjustmentDate(timeRule.DaylightTransitionEnd, If(EngDate.Month > timeRule.DaylightTransitionEnd.Month, EngDate.Year + 1, EngDate.Year))

                                            ' The buffer holds the end date first, then the start
                                            ' date, three characters each.
                                            buff = ChrW(Utils.HexToDec(Format(Dst_End, "dd"))) & ChrW(Utils.HexToDec(Format(Dst_End, "MM"))) & ChrW(Utils.HexToDec(Format(Dst_End, "yy"))) & changedate
                                        End If
                                    End If
                                End If
                                ' The four listed panel types take this buffer at &H390 and the
                                ' others at &H39A, both in bank 0. The clock is sent even if this
                                ' write fails.
                                Select Case ToPanel.Type
                                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN, Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX
                                        PackagesComm.CreateUploadPackage(ToPanel.Serial, buff, &H390, 0)
                                        cmd_success = PackagesComm.SendPackage(buff)
                                    Case Else
                                        PackagesComm.CreateUploadPackage(ToPanel.Serial, buff, &H39A, 0)
                                        cmd_success = PackagesComm.SendPackage(buff)
                                End Select

                                ' Weekday with vbSunday gives 1 for Sunday, so current_day is 0
                                ' for Sunday and 1 to 6 for Monday to Saturday. Sunday is then
                                ' sent as 7.
                                Dim current_day As Integer = (Weekday(EngDate, vbSunday) - 1)

                                Package_string = Nothing
                                ' The clock is ten characters: second, minute, &H80, hour, &H80,
                                ' weekday, &H80, day, month with &H40 set, and year modulo 100.
                                ' Each numeric field goes through Utils.HexToDec as decimal text,
                                ' so at 14:07:32 the hour comes from "14" and the second from
                                ' "32".
                                Package_string = Package_string & ChrW(Utils.HexToDec(CStr(EngDate.Second)))
                                Package_string = Package_string & ChrW(Utils.HexToDec(CStr(EngDate.Minute)))
                                Package_string = Package_string & ChrW(&H80)
                                Package_string = Package_string & ChrW(Utils.HexToDec(CStr(EngDate.Hour)))
                                Package_string = Package_string & ChrW(&H80)
                                Package_string = Package_string & ChrW(If(current_day = 0, 7, current_day))
                                Package_string = Package_string & ChrW(&H80)
                                Package_string = Package_string & ChrW(Utils.HexToDec(CStr(EngDate.Day)))
                                Package_string = Package_string & ChrW(Utils.HexToDec(CStr(EngDate.Month)) Or &H40)
                                Package_string = Package_string & ChrW(Utils.HexToDec(CStr(EngDate.Year Mod 100)))

                                ' The newer clock command is tried first. Only if it fails is the
                                ' same data written through a generic upload to the row's address.
                                cmd_success = Commands.CallNewSyncClock(ToPanel.Serial, Package_string)
                                If Not cmd_success Then
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                End If

                            Case Enums.PackageType.MemoryViewer

                                ' Refreshes the memory view for the principal whose Guid is in
                                ' Package_string: that principal's earlier rows are deleted first.
                                ' Guid.Parse throws on text that is not a Guid, which ends in the
                                ' Catch.
                                Using conn As DbConnection = DAL.Common.GetNewConnection()
                                    conn.Open()
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand("DELETE FROM MemoryViewer WHERE Principal_ID = @Principal_ID ", conn)
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Principal_ID", DAL.DbDataType.UniqueIdentifier, 16, System.Guid.Parse(Package_string)))
                                        cmd.ExecuteNonQuery()
                                    End Using
                                    conn.Close()
                                End Using

                                ' Makes 16 reads starting at the row's address, and stores each
                                ' successful answer as hex text with its address.
                                For count = 0 To 15
                                    cmd_success = Status.PollEpromStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)
                                    If (cmd_success) Then
                                        Utils.ConvertPanelDataToHexValue(Answer)
                                        Using conn As DbConnection = DAL.Common.GetNewConnection()
                                            Using cmd As DbCommand = DAL.Common.GetNewCommand("INSERT INTO MemoryViewer VALUES (NEWID(), @Principal_ID, @MemoryLocation, @MemoryData) ", conn)
                                                ' The principal ID is stored as text here, while the
                                                ' delete passes it as a Guid.
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Principal_ID", DAL.DbDataType.NVarChar, 50, Package_string.ToString()))
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@MemoryLocation", DAL.DbDataType.NVarChar, 50, If(MemoryLocation, String.Empty)))
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@MemoryData", DAL.DbDataType.NVarChar, 4000, If(Answer, String.Empty)))
                                                conn.Open()
                                                cmd.ExecuteNonQuery()
                                                conn.Close()
                                            End Using
                                        End Using

                                    End If
                                    ' The address moves 16 per read, whether or not the read
                                    ' succeeded. From 4096, the reads cover 4096 to 4336.
                                    MemoryLocation = CInt(MemoryLocation) + 16
                                Next
                            ' 62 runs the recovery, 64 reads a reader diagnostic record, and 65
                            ' and 71 read memory.
                            Case 62, 64, 65, 71
                                If (Action = 62) Then
                                    ' Status 30 marks the recovery as in progress. The package
                                    ' counts as successful whatever ACUDisasterRecovery does, because no
                                    ' result is checked.
                                    UpdateServerPackageStatus(PackageID, 30)
                                    Call DisasterRecovery.ACUDisasterRecovery(ToPanel.Serial, ToPanel_ID, ToPanel.Type, MemoryAmount, ToPanel.Site_ID)
                                    cmd_success = True
                                ElseIf (Action <> 64) Then
                                    ' Reads the row's address. When that is &H945 (2373), the
                                    ' converted answer is stored as the lockdown status.
                                    cmd_success = Status.PollEpromStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)

                                    If (cmd_success) Then
                                        Utils.ConvertPanelDataToAscValue(Answer)

                                        If (MemoryLocation = &H945) Then
                                            Status.UpdateLockDownStatus(ToPanel_ID, Answer)
                                        End If
                                    End If
                                Else
                                    Dim flag_package As String = ""
                                    Dim found_card As Boolean = False
                                    ' The single byte at &HB4 acts as a flag: only when it reads
                                    ' 255 is the record at the row's address read and decoded.
                                    Dim flag_success As Boolean = Status.PollEpromStatus(ToPanel.Serial, flag_package, &HB4, 1, MemoryBank, Answer)
                                    If (flag_success And Utils.AscB(Mid(Answer, 1, 1)) = 255) Then
                                        cmd_success = Status.PollEpromStatus(ToPanel.Serial, Package_string, MemoryLocation, MemoryAmount, MemoryBank, Answer)
                                        If (cmd_success) Then
                                            Dim raw_hex As String = Nothing
                                            Dim jumper_settings As String = Commands.GetReaderJumperSettings(ToPanel_ID)
                                            Dim byte0 As String
                                            Dim byte1 As String
                                            Dim byte2 As String
                                            Dim byte3 As String
                                            Dim byte4 As String
                                            ' The jumper text from GetReaderJumperSettings chooses
                                            ' between two record layouts. "000000" and "000001"
                                            ' take the short card number; any other value takes
                                            ' the longer one.
                                            If (jumper_settings = "000000" OrElse jumper_settings = "000001") Then
                                                ' The card number is characters 7 and 8 read as four
                                                ' hex digits. Codes 0x01 and 0x2C give "012C", which
                                                ' is shown as 00300.
                                                Dim card_high As String = Hex(Utils.AscB(Mid(Answer, 7, 1))).PadLeft(2, "0")
                                                Dim card_low As String = Hex(Utils.AscB(Mid(Answer, 8, 1))).PadLeft(2, "0")
                                                byte0 = Hex(Utils.AscB(Mid(Answer, 1, 1))).PadLeft(2, "0")
                                                byte1 = Hex(Utils.AscB(Mid(Answer, 2, 1))).PadLeft(2, "0")
                                                byte2 = Hex(Utils.AscB(Mid(Answer, 6, 1))).PadLeft(2, "0")
                                                byte3 = Hex(Utils.AscB(Mid(Answer, 7, 1))).PadLeft(2, "0")
                                                byte4 = Hex(Utils.AscB(Mid(Answer, 8, 1))).PadLeft(2, "0")
                                                raw_hex = byte0 & byte1 & byte2 & byte3 & byte4
                                                ' The text is built from the raw record, including
                                                ' characters 74 and 75, before Answer is replaced,
                                                ' so this must stay a single assignment.
                                                Answer = "Reader # " & Utils.AscB(Mid(Answer, 5, 1)) & " Batch # " & Format(Utils.AscB(Mid(Answer, 6, 1)), "000") & _
                                                         " Card Number " & Format(Utils.HexToDec(card_high & card_low), "00000") & _
                                                         " Bits: " & Utils.HexToDec(Hex(Utils.AscB(Mid(Answer, 74, 1)))) & _
                                                         " Raw Hex: " & byte0 & "-" & byte1 & "-" & byte2 & "-" & byte3 & "-" & byte4 & _
                                                         " Flags: " & Utils.HexToDec(Hex(Utils.AscB(Mid(Answer, 75, 1))))
                                                ' The last character of the text is the last digit
                                                ' of the flags value. The record counts as a card
                                                ' when that digit is 1 to 4.
                                                If (CDbl(Mid(Answer, Answer.Length, 1)) <= 4 And Not (CDbl(Mid(Answer, Answer.Length, 1)) = 0)) Then
                                                    found_card = True
                                                End If
                                            Else
                                                Dim byte_first As String = Hex(Utils.AscB(Mid(Answer, 9, 1))).PadLeft(2, "0")
                                                byte0 = Hex(Utils.AscB(Mid(Answer, 1, 1))).PadLeft(2, "0")
                                                byte1 = Hex(Utils.AscB(Mid(Answer, 2, 1))).PadLeft(2, "0")
                                                byte2 = Hex(Utils.AscB(Mid(Answer, 6, 1))).PadLeft(2, "0")
                                                byte3 = Hex(Utils.AscB(Mid(Answer, 7, 1))).PadLeft(2, "0")
                                                byte4 = Hex(Utils.AscB(Mid(Answer, 8, 1))).PadLeft(2, "0")
                                                ' When the value in character 74 is 75, the record
                                                ' is split into three fields. Otherwise the six raw
                                                ' bytes are shown together as one number.
                                                If (Utils.HexToDec(Hex(Utils.AscB(Mid(Answer, 74, 1)))) = 75) Then
                                                    Dim diag_text As String = ""
                                                    diag_text = "Reader # " & Utils.AscB(Mid(Answer, 5, 1))
                                                    ' Agency is the first 14 bits of byte_first, byte0
                                                    ' and the high hex digit of byte1, joined as binary
                                                    ' text from Utils.calcdec2binFull. System takes the
                                                    ' last 2 bits of byte0, all of byte1 and the low 4
                                                    ' bits of byte2's high digit, then keeps the last
                                                    ' 14.
                                                    diag_text = diag_text & " Agency: " & Format(Utils.calcbin2den(Left(Utils.calcdec2binFull(Utils.HexToDec(byte_first)) & Utils.calcdec2binFull(Utils.HexToDec(byte0)) & Utils.calcdec2binFull(Utils.HexToDec(Left(byte1, 1))), 14)), "0000")
                                                    diag_text = diag_text & " System: " & Format(Utils.calcbin2den(Right(Right(Utils.calcdec2binFull(Utils.HexToDec(byte0)), 2) & Utils.calcdec2binFull(Utils.HexToDec(byte1)) & Right(Utils.calcdec2binFull(Utils.HexToDec(Left(byte2, 1))), 4), 14)), "0000")
                                                    ' The card number is the last hex digit of byte2,
                                                    ' followed by byte3 and byte4. "3A", "01" and "02"
                                                    ' give "A0102", which is 655618.
                                                    raw_hex = Utils.HexToDec(Right(byte2, 1) & byte3 & byte4)
                                                    diag_text = diag_text & " Card Number: " & raw_hex
                                                    diag_text = diag_text & " Raw Hex: " & byte_first & "-" & byte0 & "-" & byte1 & "-" & byte2 & "-" & byte3 & "-" & byte4 & " Flags: " & Format(Utils.HexToDec(Hex(Utils.AscB(Mid(Answer, 75, 1)))), "00")
                                                    Answer = diag_text
                                                    ' A record whose six bytes are all zero holds no
                                                    ' card, so nothing is logged.
                                                    If (byte_first & byte0 & byte1 & byte2 & byte3 & byte4 <> "000000000000") Then
                                                        found_card = True
                                                    End If
                                                Else
                                                    raw_hex = byte_first & byte0 & byte1 & byte2 & byte3 & byte4
                                                    Answer = "Reader # " & Utils.AscB(Mid(Answer, 5, 1)) & " Card Number: " & raw_hex & _
                                                             " Bits: " & Utils.HexToDec(Hex(Utils.AscB(Mid(Answer, 74, 1)))) & _
                                                             " Raw Hex: " & byte_first & "-" & byte0 & "-" & byte1 & "-" & byte2 & "-" & byte3 & "-" & byte4 & _
                                                             " Flags: " & Utils.HexToDec(Hex(Utils.AscB(Mid(Answer, 75, 1))))
                                                    If (byte_first & byte0 & byte1 & byte2 & byte3 & byte4 <> "000000000000") Then
                                                        found_card = True
                                                    End If
                                                End If
                                            End If
                                            If (found_card) Then
                                                ' The raw hex is left-padded to 16 characters before
                                                ' it is stored.
                                                raw_hex = raw_hex.PadLeft(16, "0")
                                                Using conn As DbConnection = DAL.Common.GetNewConnection()
                                                    Using cmd As DbCommand = DAL.Common.GetNewCommand("INSERT INTO ReaderDiag (ID, Panel_ID, ReaderDiagInfo, RawHex, [Date] ) VALUES (NEWID(), @Panel_ID, @ReaderDiagInfo, @RawHex, @DateTime) ", conn)
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ReaderDiagInfo", DAL.DbDataType.NVarChar, 4000, Answer))
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@RawHex", DAL.DbDataType.NVarChar, 50, raw_hex))
                                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(Now, "yyyy-MM-dd HH:mm:ss")))
                                                        conn.Open()
                                                        cmd.ExecuteNonQuery()
                                                        conn.Close()
                                                    End Using
                                                End Using
                                            End If
                                            ' Writes a null character back to &HB4, clearing the
                                            ' 255 checked earlier. The next action-64 package
                                            ' reads a record only after the flag is set to 255
                                            ' again. This write decides the package's result.
                                            flag_package = vbNullChar
                                            PackagesComm.CreateUploadPackage(ToPanel.Serial, flag_package, &HB4, 0)
                                            cmd_success = PackagesComm.SendPackage(flag_package)
                                        Else
                                            Utils.ConvertPanelDataToAscValue(Answer)
                                        End If
                                    Else
                                        ' When the flag is not 255, the package takes the flag
                                        ' read's result, so a successful read with no pending
                                        ' record still counts as done.
                                        cmd_success = flag_success
                                    End If
                                End If
                            Case 63
                                ' Adds 500 to a 16-bit counter and writes it back to two places,
                                ' then makes two further fixed writes. The package's result is
                                ' that of the last write.
                                Package_string = String.Empty
                                If (Status.PollEpromStatus(ToPanel.Serial, String.Empty, &HA, 3, 0, Package_string)) Then
                                    ' The first two bytes form a little-endian number: 0x10 then
                                    ' 0x27 give 10000, so new_value is 10500.
                                    Dim new_value As Long = Utils.AscB(Mid(Package_string, 2, 1)) * 256 + Utils.AscB(Mid(Package_string, 1, 1)) + 500
                                    ' 10500 splits into a low byte of 4 and a high byte of 41
                                    ' (0x2904). A stored value above 65035 would give a high byte
                                    ' above 255.
                                    Dim low_byte As String = ChrW(CInt(new_value Mod 256))
                                    Dim high_byte As String = ChrW(CInt(new_value \ 256))
                                    Dim third_byte As String = ChrW(Utils.AscB(Mid(Package_string, 3, 1)))
                                    Package_string = String.Format("{0}{1}{2}", low_byte, high_byte, third_byte)
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &HD, 0)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                    ' The same three characters, including the unchanged third
                                    ' byte, are written to both &HD and &H27.
                                    Package_string = String.Format("{0}{1}{2}", low_byte, high_byte, third_byte)
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H27, 0)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                    Package_string = ChrW(CInt("255"))
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H6A, 0)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                    Package_string = ChrW(CInt("023")) & ChrW(CInt("112"))
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, &H18, 0)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                End If
                            Case Enums.PackageType.WatchDog
                                ' Reads the single byte at &HFF and writes it to the system log
                                ' with code 27. A read with an empty answer still counts as
                                ' success, and a failed read logs an error line instead.
                                Dim log_text As String = "Serial Number: " & ToPanel.Serial
                                If (Status.PollEpromStatus(ToPanel.Serial, Package_string, &HFF, 1, 0, Answer)) Then
                                    If (Len(Answer) > 0) Then
                                        log_text = log_text & Environment.NewLine & "WDT Reset Value: " & Utils.AscB(CChar(Answer))
                                        Commands.WriteSystemLog(ToPanel.Site_ID.ToString(), 27, log_text)
                                    End If
                                    cmd_success = True
                                Else
                                    cmd_success = False
                                    log_text = log_text & Environment.NewLine & "Error Retrieving WDT Reset Value"
                                    Commands.WriteSystemLog(ToPanel.Site_ID.ToString(), 27, log_text)
                                End If
                            Case Enums.PackageType.SetAntiPassBackResetTimer
                                PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                cmd_success = PackagesComm.SendPackage(Package_string)
                            Case Enums.PackageType.SETPANEL_AUTODIALCOMMAND
                                PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                cmd_success = PackagesComm.SendPackage(Package_string)
                            Case Enums.PackageType.CallbackTime
                                ' The callback time is stored as decimal text and sent as the
                                ' single character with that code, so "15" is sent as code 15.
                                ' Non-numeric text sends nothing and ends with status 20.
                                If (IsNumeric(Package_string)) Then
                                    Package_string = ChrW(CInt(Package_string))
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                End If
                            Case Enums.PackageType.JumperSettings
                                ' Reads a set of panel settings and writes them to
                                ' PanelJumperSettings in one upsert. Each read uses
                                ' PollPanelTypeStatus with request and response as working
                                ' strings. A failed read only leaves its field empty, and the
                                ' package always ends as successful.
                                Dim J18 As String = String.Empty
                                Dim J16 As String = String.Empty
                                Dim J3 As String = String.Empty
                                Dim J15 As String = String.Empty
                                Dim Master As String = String.Empty
                                Dim response As String = String.Empty
                                Dim request As String = String.Empty
                                Dim temp_array As String = String.Empty
                                Dim GetEFMResultsinMalfunctions As Boolean = False
                                Dim PanelTime As Date = Date.MinValue
                                Dim ModelType As Integer
                                Dim isJumper18Set As Boolean
                                If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H80F0, 6, 0, response)) Then
                                    ' The six bytes at &H80F0 become twelve hex characters, two
                                    ' per byte.
                                    Answer = Utils.calcden2hex(Utils.AscB(Mid(response, 1, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 2, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 3, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 4, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 5, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 6, 1)))
                                    ' Val reads characters 3 and 4 as a decimal number and stops
                                    ' at the first non-digit, so "07" gives 7 and "0A" gives 0. A
                                    ' value of 6 or more sets GetEFMResultsinMalfunctions, which
                                    ' is stored as DIPSwitch.
                                    If Val(Mid(Answer, 3, 2)) >= 6 Then
                                        GetEFMResultsinMalfunctions = True
                                    End If
                                End If
                                Answer = Nothing
                                response = Nothing
                                request = Nothing
                                Dim returned_value As String = ""
                                Dim J18LB As String
                                Dim J3LB As String
                                ' The read addresses are kept as decimal text and converted with
                                ' CLng when used: 1520 and 1522 for the four listed types, 960 and
                                ' 962 for the rest.
                                Select Case ToPanel.Type
                                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN, Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX
                                        J18LB = "1520"
                                        J3LB = "1522"
                                    Case Else
                                        J18LB = "960"
                                        J3LB = "962"
                                End Select
                                ' Six panel types skip the J18 read entirely and leave it empty.
                                If ToPanel.Type <> Enums.PanelType.CA100 AndAlso ToPanel.Type <> Enums.PanelType.CA8WLS AndAlso ToPanel.Type <> Enums.PanelType.CA150WLN AndAlso ToPanel.Type <> Enums.PanelType.CA150EVKX AndAlso ToPanel.Type <> Enums.PanelType.CA150EVTX AndAlso ToPanel.Type <> Enums.PanelType.SDAC Then

                                    If GetEFMResultsinMalfunctions Then
                                        If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &HF6, 1, 0, response)) Then
                                            J18 = ""
                                            ' response is replaced by the decimal text of its
                                            ' first byte's code, so it can be converted to a Long.
                                            response = Utils.AscB(CChar(response))
                                            If IsNumeric(response) Then
                                                temp_array = Utils.LongToBinary(CLng(response), False, False)
                                                ' The last 8 binary digits are kept and the final
                                                ' two are inverted. A byte of 5, read as "00000101",
                                                ' becomes "00000110".
                                                If Len(temp_array) > 7 Then
                                                    temp_array = Right(temp_array, 8)
                                                    Dim sub_str = Mid(temp_array, 7, 1)
                                                    Select Case sub_str
                                                        Case "1"
                                                            Mid(temp_array, 7, 1) = "0"
                                                        Case "0"
                                                            Mid(temp_array, 7, 1) = "1"
                                                    End Select

                                                    Select Case Mid(temp_array, 8, 1)
                                                        Case "1"
                                                            Mid(temp_array, 8, 1) = "0"
                                                        Case "0"
                                                            Mid(temp_array, 8, 1) = "1"
                                                    End Select
                                                    J18 = temp_array
                                                End If
                                            End If
                                        End If
                                    ElseIf (Status.PollPanelTypeStatus(ToPanel.Serial, request, CLng(J18LB), 1, 0, response)) Then
                                        temp_array = Utils.LongToBinary(Utils.AscB(Mid(response, 1, 1)), True, False)
                                        returned_value = ""
                                        If Len(temp_array) > 7 Then
                                            temp_array = Right(temp_array, 8)
                                            returned_value = temp_array
                                            J18 = Right(returned_value, 5)
                                        End If
                                    End If
                                End If

                                ' J16 starts from the byte at &H8050 with its 8 binary digits
                                ' reversed. A byte of 1, read as "00000001", becomes "10000000".
                                If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H8050, 1, 0, response)) Then
                                    temp_array = Utils.LongToBinary(Utils.AscB(CChar(response)), True, False)
                                    returned_value = ""
                                    J16 = returned_value
                                    If Len(temp_array) > 7 Then
                                        temp_array = Right(temp_array, 8)
                                        Dim J16_Current_byte As Integer = 8
                                        Do While J16_Current_byte >= 1
                                            returned_value = returned_value & Mid(temp_array, J16_Current_byte, 1)
                                            J16_Current_byte -= 1
                                        Loop

                                        ' The six listed types add the first 4 characters of the
                                        ' reversed byte at &H8051, giving 12 characters. If that
                                        ' read fails, nothing is added.
                                        If ToPanel.Type = Enums.PanelType.CA100 OrElse ToPanel.Type = Enums.PanelType.CA8WLS OrElse ToPanel.Type = Enums.PanelType.CA150WLN OrElse ToPanel.Type = Enums.PanelType.CA150EVKX OrElse ToPanel.Type = Enums.PanelType.CA150EVTX OrElse ToPanel.Type = Enums.PanelType.SDAC Then
                                            Dim j17 As String = Nothing
                                            Dim j16_low As String = Nothing
                                            If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H8051, 1, 0, response)) Then
                                                j17 = Utils.LongToBinary(Utils.AscB(CChar(response)), True, False)
                                                j16_low = ""

                                                If Len(j17) > 7 Then
                                                    j17 = Right(j17, 8)
                                                    Dim current_byte As Integer = 8
                                                    Do While current_byte >= 1
                                                        j16_low = j16_low & Mid(j17, current_byte, 1)
                                                        current_byte = current_byte - 1
                                                    Loop
                                                End If
                                            Else
                                                j16_low = ""
                                            End If

                                            J16 = returned_value & Left(j16_low, 4)
                                        Else
                                            J16 = returned_value
                                        End If
                                    End If
                                End If

                                ' Other types without the flag add a dash and the reversed &H8051
                                ' byte, giving 17 characters such as "10000000-01000000". With the
                                ' flag set, J16 stays at 8 characters.
                                If (ToPanel.Type <> Enums.PanelType.CA100 AndAlso ToPanel.Type <> Enums.PanelType.CA8WLS AndAlso ToPanel.Type <> Enums.PanelType.CA150WLN AndAlso ToPanel.Type <> Enums.PanelType.CA150EVKX AndAlso ToPanel.Type <> Enums.PanelType.CA150EVTX AndAlso ToPanel.Type <> Enums.PanelType.SDAC AndAlso Not GetEFMResultsinMalfunctions) AndAlso (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H8051, 1, 0, response)) Then

                                    temp_array = Utils.LongToBinary(Utils.AscB(Mid(response, 1, 1)), True, False)
                                    returned_value = ""

                                    If Len(temp_array) > 7 Then
                                        temp_array = Right(temp_array, 8)
                                        Dim intCurrByte As Integer = 8
                                        Do While intCurrByte >= 1
                                            returned_value = returned_value & Mid(temp_array, intCurrByte, 1)
                                            intCurrByte = intCurrByte - 1
                                        Loop

                                        J16 = J16 & "-" & returned_value
                                    End If
                                End If

                                ' Two bytes are read but only the first is used. The six listed
                                ' types store its 8 digits reversed, and the others store its last
                                ' 6.
                                If (Status.PollPanelTypeStatus(ToPanel.Serial, request, CLng(J3LB), 2, 0, response)) Then

                                    temp_array = Utils.LongToBinary(Utils.AscB(Mid(response, 1, 1)), True, False)
                                    If Len(temp_array) > 6 Then
                                        If ToPanel.Type = Enums.PanelType.CA100 OrElse ToPanel.Type = Enums.PanelType.CA8WLS OrElse ToPanel.Type = Enums.PanelType.CA150WLN OrElse ToPanel.Type = Enums.PanelType.CA150EVKX OrElse ToPanel.Type = Enums.PanelType.CA150EVTX OrElse ToPanel.Type = Enums.PanelType.SDAC Then
                                            returned_value = ""
                                            temp_array = Right(temp_array, 8)
                                            Dim intCurrByte As Integer = 8
                                            Do While intCurrByte >= 1
                                                returned_value = returned_value & Mid(temp_array, intCurrByte, 1)
                                                intCurrByte = intCurrByte - 1
                                            Loop
                                            temp_array = returned_value
                                        Else
                                            temp_array = Right(temp_array, 6)
                                        End If
                                        J3 = temp_array
                                    End If
                                End If

                                If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H1, 7, 0, response)) Then
                                    ' The seven bytes at &H1 give the panel clock: byte 7 is the
                                    ' year within the century, 6 the month, 5 the day, 1 the hour,
                                    ' 2 the minute and 3 the second. Utils.DecimalDoubleToHex
                                    ' turns each byte into hex digits that CInt then reads as
                                    ' decimal, so a month byte of 0x12 gives 12.
                                    PanelTime = New DateTime(CInt("20" & Utils.ZPad(Utils.DecimalDoubleToHex(Asc(Mid(response, 7, 1))), 2)), CInt(Utils.DecimalDoubleToHex(Utils.AscB(Mid(response, 6, 1)))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(Mid(response, 5, 1)))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(Mid(response, 1, 1)))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(Mid(response, 2, 1)))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(Mid(response, 3, 1)))))
                                End If


                                Dim PCBBoard As String = Nothing
                                Dim FPGAVersion As String = Nothing
                                Dim SerialNumber As String = Nothing

                                If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H80F0, 6, 0, response)) Then
                                    response = Utils.calcden2hex(Utils.AscB(Mid(response, 1, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 2, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 3, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 4, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 5, 1))) & Utils.calcden2hex(Utils.AscB(Mid(response, 6, 1)))

                                    ' The first two hex characters select a board label for six
                                    ' known values. Any other value leaves isJumper18Set False,
                                    ' and the board, version and serial stay Nothing.
                                    Select Case UCase(Left(response, 2))
                                        Case "0A"
                                            isJumper18Set = True
                                            PCBBoard = "PC109x"
                                        Case "0B"
                                            isJumper18Set = True
                                            PCBBoard = "PC115x"
                                        Case "0C"
                                            isJumper18Set = True
                                            PCBBoard = "PC120x"
                                        Case "0D"
                                            isJumper18Set = True
                                            PCBBoard = "PC125x"
                                        Case "0E"
                                            isJumper18Set = True
                                            PCBBoard = "PC130x"
                                        Case "0F"
                                            isJumper18Set = True
                                            PCBBoard = "PC135x"
                                        Case Else
                                            isJumper18Set = False
                                    End Select

                                    If isJumper18Set Then
                                        ' Characters 3 and 4 are kept as text for the version.
                                        FPGAVersion = Mid(response, 3, 2)

                                        Dim SerialNo As String = UCase(Mid(response, 5, 6))
                                        ' Characters 5 to 10 form three two-digit groups, each
                                        ' read with CInt, so "010203" gives "1.2.3". A group
                                        ' containing a hex letter makes CInt throw, which ends in
                                        ' the Catch.
                                        SerialNumber = CInt(Left(SerialNo, 2)) & "." & CInt(Mid(SerialNo, 3, 2)) & "." & CInt(Right(SerialNo, 2))

                                        Dim model_hex As String = UCase(Right(response, 2))
                                        ' The last two hex characters give ModelType, which
                                        ' otherwise stays 0.
                                        ModelType = Convert.ToInt32(Utils.HexToDecimal(model_hex))
                                    End If

                                End If

                                ' Relies on the numeric order of the PanelType enum: only types
                                ' below IP150 run the input tests.
                                If (ToPanel.Type < Enums.PanelType.IP150) Then
                                    ' The tests run when character 8 of J16 is "0" without the
                                    ' flag, or when character 1 of J18 is "1" with the flag.
                                    If ((Not GetEFMResultsinMalfunctions AndAlso Mid(J16, 8, 1) = "0") OrElse (GetEFMResultsinMalfunctions AndAlso Mid(J18, 1, 1) = "1")) Then

                                        Dim TestSuccessful_Fire As Boolean = False
                                        Dim TestSuccessful_LowBattery As Boolean = False
                                        Dim TestSuccessful_Tamper As Boolean = False
                                        Dim TestsuccessfulUO As Boolean = False
                                        Dim Fire As String = Nothing
                                        Dim LowBattery As String = Nothing
                                        Dim Tamper As String = Nothing
                                        Dim IOCBTest As String = Nothing

                                        request = Nothing
                                        ' Three reads of &H22E1, two seconds apart. Each field is
                                        ' compared with its value from the previous read, so a
                                        ' test passes only when the third read differs from the
                                        ' second: 5, 5, 6 passes and 5, 6, 6 fails. A failed read
                                        ' keeps the earlier results.
                                        For my_count = 1 To 3
                                            response = Nothing
                                            If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H22E1, 4, 0, response)) Then
                                                Utils.ConvertPanelDataToAscValue(response)
                                                For xRL = 1 To 4
                                                    ' The first three fields end with commas. When no
                                                    ' comma is left, the remaining text is taken as the
                                                    ' fourth (IOCB) field, so a reply with fewer commas
                                                    ' reaches that field sooner.
                                                    If InStr(1, response, ",", CompareMethod.Text) > 0 Then

                                                        Select Case xRL
                                                            Case 1
                                                                If Fire <> Left(response, InStr(1, response, ",", CompareMethod.Text) - 1).PadLeft(3, "0") Then
                                                                    TestSuccessful_Fire = True
                                                                Else
                                                                    TestSuccessful_Fire = False
                                                                End If
                                                                ' Values are padded to three digits before
                                                                ' comparing, so "5" and "005" count as equal.
                                                                Fire = Left(response, InStr(1, response, ",", CompareMethod.Text) - 1).PadLeft(3, "0")
                                                            Case 2
                                                                If LowBattery <> Left(response, InStr(1, response, ",", CompareMethod.Text) - 1).PadLeft(3, "0") Then
                                                                    TestSuccessful_LowBattery = True
                                                                Else
                                                                    TestSuccessful_LowBattery = False
                                                                End If
                                                                LowBattery = Left(response, InStr(1, response, ",", CompareMethod.Text) - 1).PadLeft(3, "0")
                                                            Case 3
                                                                If Tamper <> Left(response, InStr(1, response, ",", CompareMethod.Text) - 1).PadLeft(3, "0") Then
                                                                    TestSuccessful_Tamper = True
                                                                Else
                                                                    TestSuccessful_Tamper = False
                                                                End If
                                                                Tamper = Left(response, InStr(1, response, ",", CompareMethod.Text) - 1).PadLeft(3, "0")
                                                        End Select
                                                        response = Mid(response, InStr(1, response, ",", CompareMethod.Text) + 1)
                                                    Else
                                                        If IOCBTest <> response.PadLeft(3, "0") Then
                                                            TestsuccessfulUO = True
                                                        Else
                                                            TestsuccessfulUO = False
                                                        End If
                                                        IOCBTest = response.PadLeft(3, "0")
                                                    End If
                                                Next
                                            End If

                                            If my_count < 3 Then
                                                System.Threading.Thread.Sleep(2000)
                                            End If
                                        Next

                                        ' J15 is four characters, P or F, for the Fire,
                                        ' LowBattery, Tamper and IOCB tests in that order. It
                                        ' stays empty when the tests are skipped.
                                        If TestSuccessful_Fire Then
                                            J15 = J15 & "P"
                                        Else
                                            J15 = J15 & "F"
                                        End If

                                        If TestSuccessful_LowBattery Then
                                            J15 = J15 & "P"
                                        Else
                                            J15 = J15 & "F"
                                        End If

                                        If TestSuccessful_Tamper Then
                                            J15 = J15 & "P"
                                        Else
                                            J15 = J15 & "F"
                                        End If

                                        If TestsuccessfulUO Then
                                            J15 = J15 & "P"
                                        Else
                                            J15 = J15 & "F"
                                        End If

                                    End If
                                End If

                                response = Nothing
                                request = Nothing

                                If (Status.PollPanelTypeStatus(ToPanel.Serial, request, 403, 1, 0, response)) Then

                                    ' A zero byte at 403 marks this panel as its own master.
                                    ' Otherwise the two bytes at &H911 are matched against the end
                                    ' of another panel's serial number.
                                    If Utils.AscB(CChar(response)) = 0 Then

                                        Master = "Is Master"
                                    Else
                                        response = Nothing
                                        request = Nothing
                                        If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H911, 2, 0, response)) Then
                                            Using conn As DbConnection = DAL.Common.GetNewConnection()
                                                Using cmd As DbCommand = DAL.Common.GetNewCommand("SELECT SerialNumber FROM Panel WHERE SerialNumber LIKE @SerialNumber AND Deleted = 0 ", conn)
                                                    ' Bytes 0x12 and 0xAB give the pattern "%12AB". The
                                                    ' first panel found supplies Master, no match gives
                                                    ' "NA", and a failed read leaves Master empty.
                                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@SerialNumber", DAL.DbDataType.NVarChar, 50, ("%" & Hex(Utils.AscB(Mid(response, 1, 1))).PadLeft(2, "0") & Hex(Utils.AscB(Mid(response, 2, 1))).PadLeft(2, "0"))))
                                                    conn.Open()
                                                    Using rdr As DbDataReader = cmd.ExecuteReader()
                                                        If rdr.HasRows Then
                                                            rdr.Read()
                                                            Master = rdr("SerialNumber")
                                                        Else
                                                            Master = "NA"
                                                        End If
                                                    End Using
                                                    conn.Close()
                                                End Using
                                            End Using
                                        End If
                                    End If
                                End If

                                response = Nothing
                                request = Nothing
                                Dim in_holiday As Boolean = False
                                ' The byte at &H65 is the one the time-zone upload writes, and a
                                ' value of 1 is stored as IsHoliday.
                                If (Status.PollPanelTypeStatus(ToPanel.Serial, request, &H65, 1, 0, response)) AndAlso Utils.AscB(CChar(response)) = 1 Then
                                    in_holiday = True
                                End If

                                ' Inserts the panel's row the first time and updates it on later
                                ' runs. LastUpdate is set by the server in UTC.
                                Sql = "IF Not Exists (SELECT Panel_ID FROM PanelJumperSettings WITH (NOLOCK) WHERE Panel_ID = @Panel_ID) " & _
                                          "BEGIN INSERT INTO PanelJumperSettings (Panel_ID, J18, J16, J3, PanelTime, LastUpdate, DIPSwitch, PCBBoardID, " & _
                                                "PCBBoardRevision, FPGACodeRevision, IOCBTest, Master, ModelType, IsHoliday) VALUES (@Panel_ID, @J18, @J16, @J3, " & _
                                                "@PanelTime, GETUTCDATE(), @DIPSwitch, @PCBBoardID, @PCBBoardRevision, @FPGACodeRevision, @IOCBTest, @Master, @ModelType, @IsHoliday) END " & _
                                      "ELSE " & _
                                          "BEGIN UPDATE PanelJumperSettings " & _
                                               "SET J18 = @J18, J16 = @J16, J3 = @J3, LastUpdate = GETUTCDATE(), PanelTime = @PanelTime, " & _
                                                "DIPSwitch = @DIPSwitch, PCBBoardID  = @PCBBoardID, PCBBoardRevision = @PCBBoardRevision, " & _
                                                "FPGACodeRevision = @FPGACodeRevision, IOCBTest = @IOCBTest, Master = @Master, ModelType = @ModelType, IsHoliday = @IsHoliday WHERE Panel_ID = @Panel_ID END "
                                Using conn As DbConnection = DAL.Common.GetNewConnection()
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(Sql, conn)
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@J18", DAL.DbDataType.NVarChar, 10, J18))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@J16", DAL.DbDataType.NVarChar, 20, J16))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@J3", DAL.DbDataType.NVarChar, 10, J3))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@IOCBTest", DAL.DbDataType.NVarChar, 10, If(J15 Is Nothing, DBNull.Value, CObj(J15))))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DIPSwitch", DAL.DbDataType.Bit, 1, GetEFMResultsinMalfunctions))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@PCBBoardID", DAL.DbDataType.NVarChar, 10, PCBBoard))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ModelType", DAL.DbDataType.Int, 4, ModelType))
                                        ' FPGAVersion is written to PCBBoardRevision, and
                                        ' SerialNumber to FPGACodeRevision.
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@PCBBoardRevision", DAL.DbDataType.NVarChar, 10, FPGAVersion))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@FPGACodeRevision", DAL.DbDataType.NVarChar, 10, SerialNumber))
                                        ' Date.MinValue means the clock read failed, and it is
                                        ' stored as NULL. Otherwise the time is passed as
                                        ' formatted text.
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@PanelTime", DAL.DbDataType.DateTime, 8, If(PanelTime = Date.MinValue, DBNull.Value, CObj(Format(PanelTime, "yyyy-MM-dd HH:mm:ss")))))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Master", DAL.DbDataType.NVarChar, 10, Master))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@IsHoliday", DAL.DbDataType.Bit, 1, in_holiday))

                                        conn.Open()
                                        cmd.ExecuteNonQuery()
                                        conn.Close()
                                    End Using
                                End Using

                                ' The package succeeds once the row is written, whatever the
                                ' individual reads returned.
                                cmd_success = True
                            Case Enums.PackageType.SETPANEL_Version
                                ' Reads four bytes at &HFFE9. The version is stored only when at
                                ' least four characters came back; otherwise the package fails.
                                Status.PollEpromStatus(ToPanel.Serial, Package_string, &HFFE9, 4, 0, Answer)
                                If (Len(Answer) > 3) Then

                                    Using conn As DbConnection = DAL.Common.GetNewConnection()
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE Panel SET FirmwareVersion = @FirmwareVersion WHERE ID = @Panel_ID ", conn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@FirmwareVersion", DAL.DbDataType.NVarChar, 50, Answer))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, ToPanel_ID))
                                            conn.Open()
                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                                    cmd_success = True
                                End If

                            Case Enums.PackageType.KONE_Specific_Connected_Mask
                                Select Case ToPanel.SubType
                                    Case 1
                                        ' SubType 1 and 2 queue the same Specific_Mask: this
                                        ' action sends State.Connected, and
                                        ' KONE_Specific_Disconnected_Mask below sends
                                        ' State.Disconnected. Other subtypes queue nothing but
                                        ' still count as successful.
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(ToPanel, Enums.State.Connected))
                                    Case 2
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(ToPanel, Enums.State.Connected))
                                End Select
                                cmd_success = True

                            Case Enums.PackageType.KONE_Specific_Disconnected_Mask
                                Select Case ToPanel.SubType
                                    Case 1
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(ToPanel, Enums.State.Disconnected))
                                    Case 2
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(ToPanel, Enums.State.Disconnected))
                                End Select
                                cmd_success = True

                            ' SubType 1 queues the DOP mask and SubType 2 the COP mask for the
                            ' whole site. Any other subtype queues nothing and still succeeds.
                            Case Enums.PackageType.KONE_Global_Connected_Mask
                                Select Case ToPanel.SubType
                                    Case 1
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(ToPanel.Site_ID, Enums.MaskType.DOP, Enums.State.Connected))
                                    Case 2
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(ToPanel.Site_ID, Enums.MaskType.COP, Enums.State.Connected))
                                End Select
                                cmd_success = True

                            Case Enums.PackageType.KONE_Global_Disconnected_Mask
                                Select Case ToPanel.SubType
                                    Case 1
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(ToPanel.Site_ID, Enums.MaskType.DOP, Enums.State.Disconnected))
                                    Case 2
                                        ToPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(ToPanel.Site_ID, Enums.MaskType.COP, Enums.State.Disconnected))
                                End Select
                                cmd_success = True

                            Case Enums.PackageType.TKE_Register_Call
                                ' For the first panel type with SubType 1, MemoryLocation must
                                ' hold a Guid and MemoryAmount must fit in 0 to 65535, or the
                                ' conversions throw into the Catch.
                                If (ToPanel.Type = Enums.PanelType.CA150EVKX AndAlso ToPanel.SubType = 1) Then
                                    ToPanel.Parent.AddToKONEMsgQueue(KONE.Open_DOP_Destination(New Guid(MemoryLocation), ToPanel, System.Convert.ToUInt16(MemoryAmount)))
                                ElseIf (ToPanel.Type = Enums.PanelType.CA150EVTX) Then
                                    ' For the other panel type, the call's fields come straight
                                    ' from the row: the user ID from MemoryLocation, the landing
                                    ' from MemoryAmount and the side from MemoryBank.
                                    Dim Command As TKERegisterCallCommand = New TKERegisterCallCommand(ToPanel)
                                    Command.UserID = MemoryLocation
                                    Command.DestinationLanding = MemoryAmount
                                    Command.DestinationSide = MemoryBank

                                    ToPanel.Parent.AddToTKEMsgQueue(Command.XSerialize)

                                End If
                                ' Counts as successful even when the panel matches neither
                                ' condition and nothing is queued.
                                cmd_success = True
                            Case Enums.PackageType.UpdateReaderSDAC
                                ' Only the two listed types take this write, and any other type
                                ' ends with status 20.
                                If (ToPanel.Type = Enums.PanelType.CA100 OrElse ToPanel.Type = Enums.PanelType.SDAC) Then
                                    PackagesComm.CreateUploadPackage(ToPanel.Serial, Package_string, MemoryLocation, MemoryBank)
                                    cmd_success = PackagesComm.SendPackage(Package_string)
                                End If
                        End Select
                    End If
DonePackage:

                    ' The package statuses used here are: 10 for success (AUXOUTPUT_UPDATESTATUS always
                    ' counts as success), 1 to put the package back for the next poll, 20 for
                    ' failure.
                    If (cmd_success Or Action = Enums.PackageType.AUXOUTPUT_UPDATESTATUS) Then
                        UpdateServerPackageStatus(PackageID, 10)
                    Else
                        ' Only these two actions go back to status 1 on failure, so they are
                        ' retried on the next poll, unless the changed-cards retry limit set
                        ' Answer_pending. Every other failed action goes to 20 and is not selected
                        ' again.
                        If (Action = Enums.PackageType.SETPANEL_UPLOADCHANGEDCARDS Or Action = Enums.PackageType.SETPANEL_GROUPUPDATE) Then
                            If (Answer_pending) Then
                                UpdateServerPackageStatus(PackageID, 20)
                            Else
                                UpdateServerPackageStatus(PackageID, 1)
                            End If
                        Else
                            UpdateServerPackageStatus(PackageID, 20)
                        End If
                        ' Failures are logged with code 7, naming the panel serial and the action
                        ' text from GetPackageType, which also receives MemoryLocation.
                        Commands.WriteSystemLog(ToPanel.Site_ID.ToString(), 7, "Error Processing Package: " & Environment.NewLine & "Serial Number: " & ToPanel.Serial & Environment.NewLine & "Action: " & GetPackageType(Action, MemoryLocation))
                    End If
                    Commands.LockUnit(ToPanel.Serial)
                End If
            Next
            ' Leaves after the last package, and the Finally block still disposes the table.
            Exit Sub
        Catch ex As Exception
            ' In debug mode, every exception is first logged in full.
            If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
            ' Any exception ends the pass, and the packages after the current one stay unprocessed
            ' with their status unchanged. A non-database exception marks the current package 20,
            ' unless no row had been read yet.
            If Not TypeOf ex Is System.Data.SqlClient.SqlException Then
                If Not PackageID.Equals(Guid.Empty) Then UpdateServerPackageStatus(PackageID, 20)
            Else
                ' A database exception leaves the current package's status as it was, so a package
                ' at 1 or 30 is selected again on a later pass.
                ErrorManagement.LogError("Cannot connect to database")
                If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
                ' Blocks the calling thread for a minute before returning, so a caller that loops
                ' on this method does not hit the database again straight away.
                Thread.Sleep(60000)
            End If

        Finally
            ' Releases the package table on every exit path.
            PackagesDT.Dispose()

        End Try
    End Sub

#End Region

End Class
