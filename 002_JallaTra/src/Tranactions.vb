' Downloads pending alarm and transaction records from each panel and turns every record into
' database rows, device-status updates and follow-up commands. GetTrans polls each panel's status
' and, for panels flagged as holding alarms or transactions, calls CollectTrans, which opens the
' panel's COM or network port, unlocks it, requests the records, verifies the reply and passes the
' payload to AssembleTransNew. AssembleTransNew cuts the payload into fixed-length records,
' resolves each record's device, credential and person through SQL lookups, maps its transaction
' type to a status code, applies logging filters and writes an Alarm row plus status changes. The
' remaining private members serve that loop: logging-filter schedule and holiday checks, last-seen
' tracking, limited-use countdown, credential disabling and panel capability checks. After the
' payload is processed, CollectTrans acknowledges the records and locks the unit.
Imports System.Data.Common
Imports JallaTra.DAL

''' <summary>
''' Holds only Shared members and declares no fields, so each call works only from its arguments,
''' the database and the shared Commands, PackagesComm and Status helpers. No state survives from
''' one panel or record to the next except what those helpers or the database keep.
''' </summary>
Friend Class Tranactions

    ''' <summary>
    ''' Walks the panels in list order and finishes each one (status poll, optional alarm and
    ''' transaction downloads, unit lock) before starting the next. The list is passed ByRef but is
    ''' only iterated, never replaced or resized, so callers see the same list back with each
    ''' Panel's flags possibly cleared by CollectTrans.
    ''' </summary>
    Public Shared Sub GetTrans(ByRef Panels As List(Of Panel))

        For Each P As Panel In Panels

            ' The status request runs before the test below, which reads P.GotStatusResponse,
            ' P.Status, P.HasAlarms and P.HasTransactions; the download decision is taken from
            ' whatever those properties hold once GetStatus has returned.
            Status.GetStatus(P)

            'If panel needs to have trans collected via download Then
            If P.Parent.DatabaseFull = False AndAlso P.GotStatusResponse AndAlso Not P.Status = 3 Then
                ' A download happens only when the parent's database is not full, a status
                ' response was received and Status is not 3. Alarms are fetched before
                ' transactions, so a panel with both flags set goes through two complete request,
                ' ACK and lock cycles, each reopening its port in CollectTrans.
                If P.HasAlarms Then
                    'Collect the trans.
                    CollectTrans(P, True)
                End If

                If P.HasTransactions Then
                    ' Runs as a separate cycle after the alarm cycle, so the transaction request
                    ' is sent even if the alarm reply was empty or cancelled and HasAlarms stayed
                    ' set.
                    CollectTrans(P, False)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Runs one complete exchange for a single request type: open the port, build the request,
    ''' unlock, send, receive, verify, hand the payload to AssembleTransNew, acknowledge, then lock.
    ''' GetAlarms picks the op code (ALARM_REQ or TRANS_REQ), the ACK variant and which pending flag
    ''' is cleared. There is no Try here, so an exception from the port, package or verify helpers
    ''' leaves this method before LockUnit is reached.
    ''' </summary>
    Private Shared Sub CollectTrans(ByVal P As Panel, ByVal GetAlarms As Boolean)

        Dim strReturnData As String = Nothing
        ' lngReturnLen starts at 0 and is the running offset handed to ReceiveDataPkg and
        ' VerifyData through intOffset; each call receives the current offset and the value it
        ' leaves in intOffset is copied back so the next call continues from there.
        Dim lngReturnLen As Long
        Dim strPackage As String
        Dim blnCancel As Boolean
        Dim eOptCode As Enums.OptCodes
        Dim intTransLength As Integer
        Dim intOffset As Integer

        ' Only COM and NIC connections open a port here; any other connection type falls through
        ' with no port opened and the sends below go to whatever channel PackagesComm already
        ' holds.
        Select Case P.ConnectionType
            Case Enums.ConnectionType.COM
                Commands.OpenComPort(P.Port, P.PortSpeed, P.Site_ID)

            Case Enums.ConnectionType.NIC
                Commands.OpenNICPort(P.IP, P.Site_ID, P.Port, P.Parent)
        End Select

        'Send out command to collect the trans
        strPackage = PackagesComm.GsAssembleDataPackage(If(GetAlarms, Enums.OptCodes.ALARM_REQ, Enums.OptCodes.TRANS_REQ), P.Serial, String.Empty)

        ' The send, receive and processing steps happen only when Unlock returns True; otherwise
        ' control goes straight to LockUnit, no ACK is sent and the panel's pending flags stay set
        ' for the next GetTrans pass.
        If P.Unlock() Then
            PackagesComm.Senddata(strPackage)

            ' intOffset carries the offset into ReceiveDataPkg, which fills strReturnData;
            ' lngReturnLen is updated from it afterwards so VerifyData starts from the same
            ' offset.
            intOffset = lngReturnLen
            PackagesComm.ReceiveDataPkg(strReturnData, intOffset)
            lngReturnLen = intOffset

            ' An empty reply skips verification, processing and the ACK, so HasAlarms or
            ' HasTransactions stays set and the same request is made on the next GetTrans pass.
            If Len(strReturnData) > 0 Then

                blnCancel = False
                intOffset = lngReturnLen
                ' The expected op code is rebuilt from GetAlarms so VerifyData compares the reply
                ' against the same request type that was sent; a reply to some other command sets
                ' blnCancel.
                eOptCode = If(GetAlarms, Enums.OptCodes.ALARM_REQ, Enums.OptCodes.TRANS_REQ)
                'Check packages to make sure that the response was to our command and not something else
                PackagesComm.VerifyData(strReturnData, intOffset, eOptCode, blnCancel)
                lngReturnLen = intOffset

                ' When VerifyData sets blnCancel the package is cancelled and nothing is processed
                ' or acknowledged, so the pending flag stays set and the panel is asked again next
                ' pass.
                If blnCancel Then
                    PackagesComm.CancelPackage()
                Else
                    'Work out how many Trans we have
                    intTransLength = (Len(strReturnData) - 1) \ If(P.Parent.In17ByteMode = False, 33, 29)

                    'Chop the fwd slash off
                    strReturnData = Mid(strReturnData, 2)

                    'Collect data from trans data
                    AssembleTransNew(strReturnData, P, GetAlarms)

                    ' intTransLength, computed above from the reply before its leading slash is
                    ' removed, counts whole records: outside 17-byte mode a 67-character reply
                    ' gives (67 - 1) \ 33 = 2, and in 17-byte mode a 59-character reply gives (59
                    ' - 1) \ 29 = 2; anything shorter than one record gives 0. AssembleTransNew
                    ' leaves its ByRef argument as Nothing and Len(Nothing) is 0, so this test is
                    ' true after every verified, uncancelled reply and the ACK is sent and the
                    ' flag cleared.
                    If Len(strReturnData) = 0 OrElse intTransLength = 0 Then
                        If GetAlarms Then
                            ' The second SendACK argument mirrors GetAlarms, so alarm and
                            ' transaction downloads are acknowledged separately.
                            PackagesComm.SendACK(P.Serial, True) 'Acknowledge the trans
                            ' Clearing the flag stops GetTrans from requesting alarms again from
                            ' this panel until something sets HasAlarms back to True.
                            P.HasAlarms = False
                        Else
                            PackagesComm.SendACK(P.Serial, False) 'Acknowledge the trans
                            P.HasTransactions = False
                        End If
                    End If

                End If

            End If

        End If

        ' Reached whether or not Unlock returned True and whether or not a reply arrived, so every
        ' exchange that gets this far ends with the unit locked again.
        Commands.LockUnit(P.Serial)

    End Sub

    ''' <summary>
    ''' Consumes DataPkg P.TransactionLength characters at a time until it is empty, building a
    ''' TransactionData from each slice and running lookups, status mapping, logging filters, the
    ''' Alarm insert and device-status updates for it. Alarm selects the Alarm row Type (1 for
    ''' alarms, 2 otherwise), the default status letter and whether the credential fallback searches
    ''' run. Each record is wrapped in its own Try, so a failing record is logged and the loop moves
    ''' on. On return the caller's DataPkg is Nothing.
    ''' </summary>
    Private Shared Sub AssembleTransNew(ByRef DataPkg As String, ByRef P As Panel, ByRef Alarm As Boolean)

        ' intStatus and intCredentialNumber are declared outside the loop and are not reset per
        ' record, so a transaction type with no case in the status Select, or a lookup that does
        ' not set the credential number, leaves the value from the previous record (0 for the
        ' first record).
        Dim intStatus As Integer
        Dim intCredentialNumber As Integer
        Dim strSQLCode As String
        Dim strReturnData As String
        Dim strTransData As String = Nothing
        ' Kept outside the Try so the Catch can still report the DeviceType, DeviceNumber and
        ' TransactionType of the record that failed.
        Dim trans As New TransactionData
        Dim strLocation As String = Nothing
        Dim AccessType_ID As Guid
        Dim strGivenName As String = Nothing
        Dim Surname As String = Nothing
        Dim Email As String = Nothing
        Dim person_ID As Guid
        Dim CustomID As String = Nothing
        ' Holds the one-letter Status written to the Alarm row: "N" or "C" by default, or "N", "R"
        ' or "D" from a logging filter; "D" suppresses the Alarm insert, the output module send
        ' and the last-seen update for that record.
        Dim strSustainAlarmTable As String
        ' Defaults to 1 and is only replaced when a reader lookup finds a non-null Direction; it
        ' is written to the Alarm row only for reader records of selected transaction types.
        Dim ReaderDirection As Integer
        ' True means the record goes through the Alarm and status steps; only transaction types
        ' 98, 99 and 124 set it to False, which skips the whole block after the status Select.
        Dim DoNotInsert As Boolean
        Dim strAction As String = Nothing

        ' Accumulates each processed record so the caller's string can be set from it after the
        ' loop.
        strReturnData = Nothing

        ' Loops on the remaining length rather than a record count; a tail shorter than
        ' TransactionLength is still taken by Left$ as one final record and then Mid$ leaves an
        ' empty string.
        Do Until Len(DataPkg) = 0

            ' The Try covers only the processing of one record, so an exception in any lookup or
            ' insert abandons that record and the loop continues with the next slice.
            Try
                ' These per-record values are reset each pass so a device, person or location
                ' found for one record never carries into the next one.
                ReaderDirection = 1
                AccessType_ID = Guid.Empty
                strGivenName = String.Empty
                Surname = String.Empty
                Email = String.Empty
                CustomID = String.Empty
                strLocation = Nothing
                strAction = Nothing
                person_ID = Nothing

                ' Takes the next record by the panel's TransactionLength, not by the 33 or 29 used
                ' in CollectTrans for counting; with a TransactionLength of 33 and 66 characters
                ' remaining, this pass takes characters 1 to 33 and the next pass takes 34 to 66.
                strTransData = Left$(DataPkg, P.TransactionLength)

                ' Each record is parsed afresh; later steps read DeviceType, DeviceNumber,
                ' TransactionType, CredentialID, CardNumber, SettingSiteNumber and TimeStamp from
                ' it and overwrite several of them in place.
                trans = New TransactionData(strTransData)

                ' Nothing means no shared device lookup below; branches that need one set this to
                ' a query using @Panel_ID and, usually, @Number.
                strSQLCode = Nothing

                ' Chooses how the record's device is resolved. The reader branch runs its own
                ' query, the other listed branches set strSQLCode for the shared lookup that
                ' follows, and any device type not listed leaves AccessType_ID empty and
                ' strLocation Nothing, which later turns into NULL columns and skips device-status
                ' updates.
                Select Case trans.DeviceType
                    Case 1, 21, 22
                        ' Device types 21 and 22 set strAction to "ON" or "OFF"; that value is
                        ' only read by transaction type 54 when arming or disarming intrusion
                        ' partitions and areas.
                        If trans.DeviceType = 21 Then
                            strAction = "ON"
                        ElseIf trans.DeviceType = 22 Then
                            strAction = "OFF"
                        End If

                        ' After this, device types 21 and 22 are indistinguishable from 1
                        ' everywhere below: the reader direction, last-seen, countdown and Alarm
                        ' DeviceType checks all see 1.
                        trans.DeviceType = 1 'Turn all Reader activity into device type 1 as its the only one that matters.

                        ' Device number 0 gets no reader lookup, so AccessType_ID stays empty and
                        ' no location is set for that record.
                        If (0 <> trans.DeviceNumber) Then

                            Select Case trans.TransactionType
                                ' Only these transaction types look up the reader; for any other
                                ' type on a reader device, AccessType_ID stays empty and later
                                ' logging settings are looked up against the panel ID instead.
                                Case 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 54, 55, 81, 82, 83, 84, 85, 86, 87, 88, 89, 90, 123, 127, 130, 131, 134
                                    ' Joins the reader to its door so one query yields the reader
                                    ' ID, its direction and the door name; TOP 1 takes the first
                                    ' row if the reader is linked to more than one door.
                                    Using DBC As DbConnection = Common.GetNewConnection(),
                                        DbCmd As DbCommand = Common.GetNewCommand("SELECT TOP 1 Reader.ID, Reader.Direction, Door.Name, Door.ID AS Door_ID " &
                                                                           "FROM Reader WITH (NOLOCK) INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Reader_ID = Reader.ID INNER JOIN Door WITH (NOLOCK) ON Door.ID = DoorReaders.Door_ID " &
                                                                           "WHERE Reader.Number = @Number AND Reader.Panel_ID = @Panel_ID ", DBC)
                                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, trans.DeviceNumber))
                                        DBC.Open()
                                        Using DR As DbDataReader = DbCmd.ExecuteReader()
                                            If DR.HasRows Then
                                                DR.Read()

                                                ' A NULL Direction keeps the default of 1 set at the
                                                ' top of the loop.
                                                If Not IsDBNull(DR("Direction")) Then
                                                    ReaderDirection = DR("Direction")
                                                End If

                                                If Not IsDBNull(DR("Name")) AndAlso Not IsDBNull(DR("Direction")) Then
                                                    ' The location is the door name plus a direction
                                                    ' suffix: a door named "Entrance" with Direction 0
                                                    ' gives "Entrance (In)", and any other non-null
                                                    ' Direction gives "Entrance (Out)". Both Name and
                                                    ' Direction must be non-null, otherwise strLocation
                                                    ' stays Nothing.
                                                    strLocation = DR("Name") & If(DR("Direction") = 0, " (In)", " (Out)")
                                                End If

                                                ' The reader ID becomes AccessType_ID, which later
                                                ' selects the logging settings (through its door),
                                                ' the DeviceStatus row, the PersonLastSeen reader
                                                ' and, for transaction type 54, the linked intrusion
                                                ' partitions and areas.
                                                AccessType_ID = DR.Item("ID")
                                            End If
                                        End Using
                                        DBC.Close()
                                    End Using
                            End Select
                        End If

                    ' Door device types use the shared lookup by door number on this panel.
                    Case 2, 5, 8
                        strSQLCode = "SELECT TOP 1 ID, Name FROM Door WITH (NOLOCK) WHERE Number = @Number AND Panel_ID = @Panel_ID "

                    Case 3
                        'Input Point
                        strSQLCode = "SELECT TOP 1 ID, Name FROM Input WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number "

                        ' For input points, transaction type 118 is rewritten to 112 and 119 to
                        ' 113 before status mapping, so inputs end up with statuses 92 and 91
                        ' while other device types reporting 118 and 119 map to 153 and 154. The
                        ' rewritten types fall outside the credential Select's list, so credential
                        ' and card are cleared for them.
                        If Not trans.TransactionType = 118 Then 'ALARM
                            If Not trans.TransactionType = 119 Then 'TROUBLE
                            Else
                                trans.TransactionType = 113
                            End If
                        Else
                            trans.TransactionType = 112
                        End If

                    ' No query is set here, so AccessType_ID stays empty; the incremented number
                    ' is what reaches the output module and the error log. Because 0 becomes 1
                    ' here, the later remap of device number 0 to 16 for transaction types 21 and
                    ' 22 never applies to these device types.
                    Case 4, 11
                        'ECU
                        trans.DeviceNumber = trans.DeviceNumber + 1

                    ' Only device type 7 gets a lookup, resolving the site time zone whose
                    ' TimeZoneNumber equals the device number; 6, 9 and 23 leave strSQLCode
                    ' Nothing. The query has no TOP, so the shared lookup reads only the first row
                    ' returned.
                    Case 6, 7, 9, 23
                        If trans.DeviceType = 7 Then
                            'TimeZones - Doors may not have Timezones (Doors activate timezones though)
                            strSQLCode = "SELECT DISTINCT [TimeZone].ID, [TimeZone].Name FROM [TimeZone] WITH (NOLOCK) INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID WHERE Panel.ID = @Panel_ID AND SiteTimeZones.TimeZoneNumber = @Number "
                        End If

                    ' The only query that selects OffName, which the shared lookup reads for
                    ' transaction types 31 and 33 to replace the name.
                    Case 10, 32
                        'Aux output
                        strSQLCode = "SELECT TOP 1 ID, Name, OffName FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number "

                    ' CA150EVKX panels get no lookup for these device types. On other panels a
                    ' non-zero number resolves a floor through the ECU banks on this panel, while
                    ' number 0 resolves fixed reader 1 for device type 12 or reader 2 for device
                    ' type 13; types 14, 16 and 17 with number 0 get nothing.
                    Case 12, 13, 14, 16, 17
                        If Not P.Type = Enums.PanelType.CA150EVKX Then
                            If trans.DeviceNumber <> 0 Then
                                strSQLCode = "SELECT TOP 1 Floor.ID, Floor.Number, Floor.Name FROM ECU WITH (NOLOCK) INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = ECU.Bank_ID INNER JOIN BankFloors ON BankFloors.Bank_ID = Bank.ID INNER JOIN Floor WITH (NOLOCK) ON Floor.ID = BankFloors.Floor_ID WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Number "
                            Else
                                Select Case trans.DeviceType
                                    Case 12
                                        ' These reader queries select only ID and Number, which is
                                        ' why the shared lookup gives device types 12 and 13 with
                                        ' number 0 fixed location text instead of reading Name.
                                        strSQLCode = "SELECT TOP 1 ID, Number FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = 1"

                                    Case 13
                                        strSQLCode = "SELECT TOP 1 ID, Number FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = 2"
                                End Select
                            End If
                        End If

                    ' The device number is incremented before the lookup, so a record with
                    ' DeviceNumber 2 queries IOCB Number 3.
                    Case 15
                        'IOCB !

                        trans.DeviceNumber = trans.DeviceNumber + 1

                        Select Case trans.TransactionType
                            ' Transaction types 21 to 25 and 50 to 53 are matched against IOCB
                            ' rows with Type 1, every other transaction type against Type 0.
                            Case 21 To 25, 50 To 53
                                strSQLCode = "SELECT TOP 1 ID, Name FROM IOCB WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number AND Type = 1 "

                            Case Else
                                strSQLCode = "SELECT TOP 1 ID, Name FROM IOCB WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number AND Type = 0 "

                        End Select

                End Select

                ' Shared lookup for all branches that set strSQLCode; both parameters are always
                ' bound, including for queries that do not reference @Number, and only the first
                ' row is read.
                If Not strSQLCode Is Nothing Then

                    Using DBC As DbConnection = Common.GetNewConnection(),
                        DbCmd As DbCommand = Common.GetNewCommand(strSQLCode, DBC)
                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, trans.DeviceNumber))
                        DBC.Open()
                        Using DR As DbDataReader = DbCmd.ExecuteReader()
                            If DR.HasRows Then
                                DR.Read()
                                ' Device types 12 and 13 with number 0 get fixed "A" and "B"
                                ' labels rather than a name column; every other lookup takes Name
                                ' when it is not NULL.
                                If trans.DeviceNumber = 0 AndAlso (trans.DeviceType = 12 OrElse trans.DeviceType = 13) Then
                                    'Comes over as Elevator
                                    Select Case trans.DeviceType
                                        Case 12
                                            strLocation = "A - Elevator Access"

                                        Case 13
                                            strLocation = "B - Elevator Access"
                                    End Select
                                Else
                                    If Not IsDBNull(DR("Name")) Then
                                        strLocation = DR("Name").ToString
                                    End If
                                End If
                                ' For non-IOCB devices, transaction types 31 and 33 replace the
                                ' location with OffName when it is not NULL; only the auxiliary
                                ' output query selects that column.
                                If Not trans.DeviceType = 15 Then
                                    Select Case trans.TransactionType
                                        Case 31, 33
                                            If Not IsDBNull(DR("OffName")) Then
                                                strLocation = DR("OffName").ToString
                                            End If
                                    End Select
                                End If
                                ' The found row's ID becomes AccessType_ID, used later for logging
                                ' settings, Alarm.AccessType_ID, time-zone status and
                                ' DeviceStatus.
                                If Not IsDBNull(DR("ID")) Then
                                    AccessType_ID = DR("ID")
                                End If
                            End If
                        End Using
                        DBC.Close()
                    End Using
                End If

                'Now find "Person_ID"	 and "Credential_ID" from the Credential number
                Select Case trans.TransactionType

                    ' Only these transaction types resolve a credential and person; any other type
                    ' clears CredentialID and CardNumber in the Case Else. The Select runs on
                    ' TransactionType after any rewrite above, so rewritten input types 112 and
                    ' 113 fall outside this list.
                    Case 1 To 8, 10 To 14, 54, 55, 98, 84 To 90, 122, 123, 134
                        ' Two identification paths: outside 17-byte mode the parsed CredentialID
                        ' is tried first and the card number or PIN is the fallback; in 17-byte
                        ' mode the parsed CredentialID is discarded and the card is matched by hex
                        ' number and site credential number, again with a card or PIN fallback.
                        If Not P.Parent.In17ByteMode Then
                            ' An empty CredentialID skips the direct lookup and goes straight to
                            ' the fallback below (for non-alarm records).
                            If Not Equals(trans.CredentialID, Guid.Empty) Then
                                'find Credential_ID and CredentialNumber as we need it
                                strSQLCode = "SELECT TOP 1 Person.GivenName, Person.Surname, Person.ID, Person.Email, Person.CustomID, Credential.Number, CredentialSettingsBySite.CredentialNumber " &
                                             "FROM PersonCredentials WITH (NOLOCK) " &
                                             "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                             "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = PersonCredentials.Credential_ID  " &
                                             "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                             "WHERE PersonCredentials.Credential_ID = @Credential_ID AND CredentialSettingsBySite.Site_ID = @Site_ID "
                                ' Resolves person and card number from the credential ID
                                ' restricted to this panel's site, so a credential that has no
                                ' CredentialSettingsBySite row for the site is treated as not
                                ' found.
                                Using DBC As DbConnection = Common.GetNewConnection(),
                                    DbCmd As DbCommand = Common.GetNewCommand(strSQLCode, DBC)
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, trans.CredentialID))
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                    DBC.Open()
                                    Using DR As DbDataReader = DbCmd.ExecuteReader()
                                        If DR.HasRows Then
                                            DR.Read()
                                            ' The parsed card number is replaced by the database
                                            ' Credential.Number, which is what the Alarm row and
                                            ' output module then receive.
                                            trans.CardNumber = DR.Item("Number")
                                            If Not IsDBNull(DR.Item("GivenName")) Then
                                                strGivenName = Trim(DR.Item("GivenName"))
                                            End If
                                            If Not IsDBNull(DR.Item("Surname")) Then
                                                Surname = Trim(DR.Item("Surname"))
                                            End If
                                            If Not IsDBNull(DR.Item("Email")) Then
                                                Email = Trim(DR.Item("Email"))
                                            End If
                                            If Not IsDBNull(DR.Item("ID")) Then
                                                person_ID = DR.Item("ID")
                                            End If
                                            If Not IsDBNull(DR.Item("CredentialNumber")) Then
                                                intCredentialNumber = DR.Item("CredentialNumber")
                                            End If
                                            If Not IsDBNull(DR.Item("CustomID")) Then
                                                CustomID = Trim(DR.Item("CustomID"))
                                            End If
                                        Else
                                            ' Clearing the ID when the credential is not known at
                                            ' this site is what lets the fallback search below run
                                            ' for transaction records.
                                            trans.CredentialID = Guid.Empty
                                        End If
                                    End Using
                                    DBC.Close()
                                End Using
                            End If

                            'only run query if alarm and couldn't find card on file
                            'if alarm and couldn't find the card in credentials, wouldn't have person ID anyway
                            If Alarm = False AndAlso Equals(trans.CredentialID, Guid.Empty) Then
                                ' The fallback runs only for non-alarm records whose credential is
                                ' still unresolved; alarm records keep empty credential and person
                                ' values. strSQLCode is reset because it still holds the device or
                                ' credential query from earlier steps.
                                strSQLCode = String.Empty
                                Select Case trans.TransactionType
                                    ' Transaction type 7 matches the card value against
                                    ' Credential.PIN, every other type against
                                    ' Credential.HexNumber; deleted credentials are excluded and
                                    ' only the first matching row is used.
                                    Case 7
                                        strSQLCode = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number, CredentialSettingsBySite.CredentialNumber " &
                                                     "FROM Credential WITH (NOLOCK) " &
                                                     "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                                     "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                                     "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                                     "WHERE Credential.PIN = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                    Case Else
                                        strSQLCode = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number, CredentialSettingsBySite.CredentialNumber " &
                                                     "FROM Credential WITH (NOLOCK) " &
                                                     "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                                     "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                                     "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                                     "WHERE Credential.HexNumber = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                End Select
                                Using DBC As DbConnection = Common.GetNewConnection(),
                                    DbCmd As DbCommand = Common.GetNewCommand(strSQLCode, DBC)
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                    ' A Nothing card number is sent as an empty string rather than
                                    ' NULL.
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, 50, If(trans.CardNumber, String.Empty)))
                                    DBC.Open()
                                    Using DR As DbDataReader = DbCmd.ExecuteReader
                                        If DR.HasRows Then
                                            DR.Read()
                                            'if trans type is upload then update credential aurora status
                                            If trans.TransactionType = 2 OrElse trans.TransactionType = 7 Then
                                                ' For transaction types 2 and 7 the matched
                                                ' credential is marked with "U" through
                                                ' Credential.SetCardUploadStatus for this site and
                                                ' panel, before the person fields are copied.
                                                Credential.SetCardUploadStatus("U", DR.Item("ID").ToString, P.Site_ID, P.ID)
                                            End If
                                            If Not IsDBNull(DR.Item("GivenName")) Then
                                                strGivenName = Trim(DR.Item("GivenName"))
                                            End If
                                            If Not IsDBNull(DR.Item("Surname")) Then
                                                Surname = Trim(DR.Item("Surname"))
                                            End If
                                            If Not IsDBNull(DR.Item("Email")) Then
                                                Email = Trim(DR.Item("Email"))
                                            End If
                                            If Not IsDBNull(DR.Item("Number")) Then
                                                trans.CardNumber = DR.Item("Number")
                                            End If
                                            If Not IsDBNull(DR.Item("Person_ID")) Then
                                                person_ID = DR.Item("Person_ID")
                                            End If
                                            If Not IsDBNull(DR.Item("CredentialNumber")) Then
                                                intCredentialNumber = DR.Item("CredentialNumber")
                                            End If
                                            If Not IsDBNull(DR.Item("ID")) Then
                                                ' Setting CredentialID from the match gives the
                                                ' later steps (DeleteExpired, countdown, last-seen,
                                                ' the KX and TX queue messages and the Alarm row) a
                                                ' credential to work with.
                                                trans.CredentialID = DR.Item("ID")
                                            End If
                                            If Not IsDBNull(DR.Item("CustomID")) Then
                                                CustomID = Trim(DR.Item("CustomID"))
                                            End If
                                        End If
                                    End Using
                                    DBC.Close()
                                End Using
                            End If
                        Else
                            ' In 17-byte mode the parsed credential ID is never used; it is
                            ' cleared first so that only a card match below can set it.
                            trans.CredentialID = Guid.Empty
                            ' A SettingSiteNumber of 0 or less skips the hex match and leaves only
                            ' the fallback search.
                            If trans.SettingSiteNumber > 0 Then
                                ' The stored HexNumber is left-padded with zeros to 34 characters
                                ' before comparison: a stored value of "1A2B" is compared as
                                ' thirty zeros followed by "1A2B", so @CardHex must be supplied in
                                ' that 34-character form, and the site credential number must
                                ' equal SettingSiteNumber.
                                strSQLCode = "SELECT TOP 1 Person.GivenName, Person.Surname, Person.ID, Person.Email, Person.CustomID, Credential.Number, Credential.ID AS CredID " &
                                             "FROM PersonCredentials WITH (NOLOCK) " &
                                             "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                             "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = PersonCredentials.Credential_ID " &
                                             "INNER JOIN CredentialSettingsBySite CSBS WITH (NOLOCK) ON CSBS.Credential_ID = Credential.ID " &
                                             "WHERE (REPLICATE('0',  34-LEN(Credential.HexNumber)) + Credential.HexNumber) = @CardHex AND CSBS.Site_ID = @Site_ID AND CSBS.CredentialNumber = @SettingsCredNum"
                                Using DBC As DbConnection = Common.GetNewConnection(),
                                    DbCmd As DbCommand = Common.GetNewCommand(strSQLCode, DBC)
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@CardHex", DbDataType.NVarChar, 50, trans.CardNumber))
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@SettingsCredNum", DbDataType.Int, 4, trans.SettingSiteNumber))
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                    DBC.Open()
                                    Using DR As DbDataReader = DbCmd.ExecuteReader()
                                        If DR.HasRows Then
                                            DR.Read()
                                            ' This query has no CredentialNumber column, so
                                            ' intCredentialNumber is not updated on this path and
                                            ' keeps its value from earlier records.
                                            trans.CardNumber = DR.Item("Number")
                                            If Not IsDBNull(DR.Item("CredID")) Then
                                                trans.CredentialID = DR.Item("CredID")
                                            End If
                                            If Not IsDBNull(DR.Item("GivenName")) Then
                                                strGivenName = Trim(DR.Item("GivenName"))
                                            End If
                                            If Not IsDBNull(DR.Item("Surname")) Then
                                                Surname = Trim(DR.Item("Surname"))
                                            End If
                                            If Not IsDBNull(DR.Item("Email")) Then
                                                Email = Trim(DR.Item("Email"))
                                            End If
                                            If Not IsDBNull(DR.Item("ID")) Then
                                                person_ID = DR.Item("ID")
                                            End If
                                            If Not IsDBNull(DR.Item("CustomID")) Then
                                                CustomID = Trim(DR.Item("CustomID"))
                                            End If
                                        End If
                                    End Using
                                    DBC.Close()
                                End Using
                            End If

                            'only run query if alarm and couldn't find card on file
                            'if alarm and couldn't find the card in credentials, wouldn't have person ID anyway
                            If Alarm = False AndAlso Equals(trans.CredentialID, Guid.Empty) Then
                                ' Same fallback as outside 17-byte mode, except the non-PIN search
                                ' also tries a 16-character padded form of the card number and no
                                ' site credential number is read.
                                Dim strLongCardNumb As String = Nothing
                                strSQLCode = String.Empty
                                Select Case trans.TransactionType
                                    Case 7
                                        strSQLCode = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                                     "FROM Credential WITH (NOLOCK) " &
                                                     "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                                     "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                                     "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                                     "WHERE Credential.PIN = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                    Case Else
                                        ' Pads the card number with leading zeros to 16
                                        ' characters: "1A2B" becomes "0000000000001A2B"; a value
                                        ' already 16 or more characters long is left unchanged.
                                        strLongCardNumb = trans.CardNumber.PadLeft(16, "0"c)

                                        strSQLCode = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                                     "FROM Credential WITH (NOLOCK) " &
                                                     "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                                     "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                                     "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                                     "WHERE (Credential.HexNumber = @CardNumber OR Credential.HexNumber = @LongCardNumber) AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                End Select
                                Using DBC As DbConnection = Common.GetNewConnection(),
                                    DbCmd As DbCommand = Common.GetNewCommand(strSQLCode, DBC)
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, 50, If(trans.CardNumber, String.Empty)))
                                    If strLongCardNumb IsNot Nothing Then
                                        ' Only the HexNumber branch sets strLongCardNumb, so the
                                        ' PIN query never gets this parameter. Substring keeps the
                                        ' last 16 characters, so an 18-character card number loses
                                        ' its first two characters in this parameter.
                                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@LongCardNumber", DbDataType.NVarChar, 50, strLongCardNumb.Substring(strLongCardNumb.Length - 16)))
                                    End If
                                    DBC.Open()
                                    Using DR As DbDataReader = DbCmd.ExecuteReader
                                        If DR.HasRows Then
                                            DR.Read()
                                            'if trans type is upload then update credential aurora status
                                            If trans.TransactionType = 2 OrElse trans.TransactionType = 7 Then
                                                Credential.SetCardUploadStatus("U", DR.Item("ID").ToString, P.Site_ID, P.ID)
                                            End If
                                            If Not IsDBNull(DR.Item("GivenName")) Then
                                                strGivenName = Trim(DR.Item("GivenName"))
                                            End If
                                            If Not IsDBNull(DR.Item("Surname")) Then
                                                Surname = Trim(DR.Item("Surname"))
                                            End If
                                            If Not IsDBNull(DR.Item("Email")) Then
                                                Email = Trim(DR.Item("Email"))
                                            End If
                                            If Not IsDBNull(DR.Item("Number")) Then
                                                trans.CardNumber = DR.Item("Number")
                                            End If
                                            If Not IsDBNull(DR.Item("Person_ID")) Then
                                                person_ID = DR.Item("Person_ID")
                                            End If
                                            If Not IsDBNull(DR.Item("ID")) Then
                                                trans.CredentialID = DR.Item("ID")
                                            End If
                                            If Not IsDBNull(DR.Item("CustomID")) Then
                                                CustomID = Trim(DR.Item("CustomID"))
                                            End If
                                        End If
                                    End Using
                                    DBC.Close()
                                End Using
                            End If
                        End If

                    Case Else
                        ' Transaction types outside the credential list carry no card identity, so
                        ' the Alarm row gets NULL Credential_ID and Credential_Number.
                        trans.CredentialID = Guid.Empty
                        trans.CardNumber = Nothing
                End Select

                'now insert the transaction into the database
                DoNotInsert = True 'ONLY AN ENTRY CAN BE 0 FOR DO NOT INSERT

                ' Maps the raw transaction type to the status code stored in Alarm.TransType and
                ' used for logging settings, output, last-seen and DeviceStatus. A type with no
                ' case, or a 21 or 22 on an unlisted device type, leaves intStatus at its previous
                ' value. Several cases also run side effects such as time-zone updates, panel
                ' resyncs or arm and disarm commands.
                Select Case trans.TransactionType
                    Case 1, 84
                        ' Type 84 is rewritten to 1, so it shares status 1 and also qualifies for
                        ' the reader direction and the limited-use countdown further down.
                        If trans.TransactionType = 84 Then
                            trans.TransactionType = 1
                        End If
                        intStatus = 1
                    Case 2
                        intStatus = 26
                    Case 3
                        intStatus = 27
                    Case 4
                        intStatus = 28
                    Case 5
                        intStatus = 29
                    Case 6
                        intStatus = 30
                    Case 7
                        intStatus = 37
                    Case 8
                        intStatus = 38
                        ' Type 8 drops the credential and card even after the lookups above found
                        ' them, so the Alarm row has neither and no countdown or last-seen update
                        ' follows.
                        trans.CredentialID = Guid.Empty
                        trans.CardNumber = String.Empty
                    Case 9
                        intStatus = 39
                    Case 10
                        intStatus = 40
                    Case 11
                        intStatus = 41
                    Case 12
                        intStatus = 42
                        ' DeleteExpired runs only when both person and credential were resolved;
                        ' failures inside it are swallowed there, so the record still gets its
                        ' Alarm row.
                        If Not Equals(person_ID, Guid.Empty) AndAlso Not Equals(trans.CredentialID, Guid.Empty) Then
                            DeleteExpired(person_ID, trans.CredentialID, P.Site_ID)
                        End If
                    Case 13
                        intStatus = 5
                    Case 14
                        intStatus = 2
                    Case 21
                        ' Status for type 21 depends on the device type: 2, 3, 4, 8, 11 and 15
                        ' give 4, 9 gives 159, 23 gives 160; other device types keep the previous
                        ' intStatus. Device number 0 becomes 16 here, after the lookups, so it
                        ' only affects the output module send and the error log.
                        Select Case trans.DeviceType
                            Case 2, 3, 4, 8, 11, 15
                                intStatus = 4
                            Case 9
                                intStatus = 159
                            Case 23
                                intStatus = 160
                        End Select
                        If trans.DeviceNumber = 0 Then
                            trans.DeviceNumber = 16
                        End If
                    Case 22
                        ' Type 22 sets status 3 only for the listed device types; the same
                        ' zero-to-16 remap of the device number follows.
                        Select Case trans.DeviceType
                            Case 2, 3, 4, 5, 8, 9, 11, 15, 23
                                intStatus = 3
                        End Select
                        If trans.DeviceNumber = 0 Then
                            trans.DeviceNumber = 16
                        End If
                    Case 23
                        intStatus = 14
                    Case 24
                        intStatus = 15
                    Case 25
                        intStatus = 10
                    Case 26
                        intStatus = 9
                    Case 27
                        ' Types 27, 28, 34 and 35 map to one status for device type 14 and a
                        ' different one for every other device type.
                        If trans.DeviceType = 14 Then
                            intStatus = 57
                        Else
                            intStatus = 17
                        End If
                    Case 28
                        If trans.DeviceType = 14 Then
                            intStatus = 56
                        Else
                            intStatus = 16
                        End If
                    Case 30
                        intStatus = 19
                    Case 31
                        intStatus = 18
                    Case 32
                        intStatus = 6
                    Case 33
                        intStatus = 7
                    Case 34
                        If trans.DeviceType = 14 Then
                            intStatus = 58
                        Else
                            intStatus = 11
                        End If
                    Case 35
                        If trans.DeviceType = 14 Then
                            intStatus = 59
                        Else
                            intStatus = 12
                        End If
                    Case 36
                        intStatus = 22
                    Case 37
                        intStatus = 23
                    Case 38, 39
                        intStatus = 47
                    Case 40
                        ' Types 40, 43 and 44 pass 1 and types 41 and 45 pass 0 to
                        ' UpdateTimeZoneStatus, using AccessType_ID, which comes from the
                        ' time-zone lookup for device type 7 and is Guid.Empty when that lookup
                        ' found nothing.
                        intStatus = 31
                        'ALSO UPDATE THE TIMEZONE STATUS AS ITS A MANUAL TIMEZONE ON.
                        Status.UpdateTimeZoneStatus(AccessType_ID, 1, P)
                    Case 41
                        intStatus = 32
                        'ALSO UPDATE THE TIMEZONE STATUS AS ITS A MANUAL TIMEZONE OFF.
                        Status.UpdateTimeZoneStatus(AccessType_ID, 0, P)
                    Case 42
                        intStatus = 43
                    Case 43
                        intStatus = 33
                        'ALSO UPDATE THE TIMEZONE STATUS AS ITS A MANUAL TIMEZONE ON.
                        Status.UpdateTimeZoneStatus(AccessType_ID, 1, P)
                    Case 44
                        intStatus = 48
                        'ALSO UPDATE THE TIMEZONE STATUS AS ITS A MANUAL TIMEZONE ON.
                        Status.UpdateTimeZoneStatus(AccessType_ID, 1, P)
                    Case 45
                        intStatus = 49
                        'ALSO UPDATE THE TIMEZONE STATUS AS ITS A MANUAL TIMEZONE OFF.
                        Status.UpdateTimeZoneStatus(AccessType_ID, 0, P)
                    Case 46
                        intStatus = 52
                    Case 47
                        intStatus = 53
                    Case 48
                        intStatus = 44
                    Case 49
                        intStatus = 45
                    Case 50
                        intStatus = 55
                    Case 51
                        intStatus = 54
                    Case 52
                        intStatus = 50
                    Case 53
                        intStatus = 51
                    Case 71
                        ' Type 71 triggers a device-status refresh and a chain of upload requests
                        ' for the panel, in this order; an exception stops the remaining calls and
                        ' is only logged in debug mode, and the record still continues to the
                        ' Alarm insert.
                        intStatus = 34
                        Try
                            Status.GetAllDeviceStatus(P.Site_ID, P.ID, P.Type)
                            Commands.SetUploadACUTimeSync(P.Site_ID, P.ID)
                            Commands.SetUploadTZandGroups(P.Site_ID, P.ID, P.Type)
                            Commands.SetUploadReaders(P.Site_ID, P.ID, P.Type)
                            Commands.AssignTimeZones(P.Site_ID, P.ID, P.Type)
                            Commands.SetUploadACUPassword(P.Site_ID, P.ID, P.Type)
                        Catch ex As Exception
                            If SharedValues.Debug Then _
                                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        End Try
                    Case 72
                        ' Type 72 queues a version package, then checks duplicate-PIN support and
                        ' extended memory, and sets the callback time only when the parent is not
                        ' DGA. A failure in any step skips the rest and is logged only in debug
                        ' mode.
                        intStatus = 35
                        Try
                            PackagesComm.CreatePackage(Enums.PackageType.SETPANEL_Version, CStr(0), CLng(0), CLng(0), Nothing, Nothing, P.ID, P.Site_ID)
                            'Check whether the panel allows duplicate PIN numbers
                            AllowDuplicatePINS(P.ID)
                            'Check if panel has extended memory
                            CheckIfExtendedMemory(P.ID)
                            If P.Parent.IsDGA = False Then
                                SetCallbackTime(P.ID, P.Site_ID)
                            End If
                        Catch ex As Exception
                            If SharedValues.Debug Then _
                                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        End Try
                    Case 73, 74
                        intStatus = 36
                    Case 60
                        intStatus = 46
                    Case 112
                        intStatus = 92
                    Case 113
                        intStatus = 91
                    Case 54
                        ' Type 54 arms or disarms every intrusion partition and area linked to the
                        ' reader, provided a credential was resolved. AccessType_ID here is the
                        ' reader ID from the reader lookup; when that lookup found nothing the
                        ' partition query gets Guid.Empty and returns no rows.
                        intStatus = 60
                        If Not Equals(trans.CredentialID, Guid.Empty) Then
                            ' Returns partitions tagged with Device_Type 11 and areas tagged with
                            ' Device_Type 16 through UNION ALL, each with its number and intrusion
                            ' panel, for everything linked to the reader's Present3 record.
                            Dim strPartAreaSQL As String = "SELECT  PartArea_ID, Number, Panel_ID, Device_Type FROM ( SELECT Present3IntrusionPartitions.IntrusionPartition_ID AS PartArea_ID, IntrusionPartition.Number AS Number, Present3IntrusionPartitions.IntrusionPanel_ID AS Panel_ID, 11 AS Device_Type FROM Reader INNER JOIN Present3 On Present3.ID = Reader.Present3_ID INNER JOIN Present3IntrusionPartitions ON Present3IntrusionPartitions.Present3_ID = Present3.ID INNER JOIN IntrusionPartition ON IntrusionPartition.ID = Present3IntrusionPartitions.IntrusionPartition_ID WHERE Reader.ID = @Reader_ID UNION ALL SELECT Present3IntrusionAreas.IntrusionArea_ID AS PartArea_ID, IntrusionArea.Number AS Number, Present3IntrusionAreas.IntrusionPanel_ID AS Panel_ID, 16 AS Device_Type FROM Reader INNER JOIN Present3 On Present3.ID = Reader.Present3_ID INNER JOIN Present3IntrusionAreas ON Present3IntrusionAreas.Present3_ID = Present3.ID INNER JOIN IntrusionArea ON IntrusionArea.ID = Present3IntrusionAreas.IntrusionArea_ID WHERE Reader.ID = @Reader_ID ) s "
                            Dim dtPartAreas As New DataTable
                            Dim blnPinFound As Boolean
                            Using DbCmd As DbCommand = Common.GetNewCommand(strPartAreaSQL, Common.GetNewConnection())
                                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, AccessType_ID))
                                Common.FillDataTable(DbCmd, dtPartAreas)
                            End Using
                            For Each Row As DataRow In dtPartAreas.Rows
                                blnPinFound = False
                                ' The PIN is looked up first through the person's intrusion user
                                ' number on that intrusion panel; only the first row is used.
                                Dim strPinSQL As String = "SELECT TOP 1 IntrusionUser.PIN FROM IntrusionUser INNER JOIN PersonSettingsBySite ON PersonSettingsBySite.IntrusionUserNumber = IntrusionUser.Number INNER JOIN PersonCredentials ON PersonCredentials.Person_ID = PersonSettingsBySite.Person_ID WHERE PersonCredentials.Credential_ID = @Credential_ID AND PersonSettingsBySite.Site_ID = @Site_ID AND IntrusionUser.Panel_ID = @Panel_ID "
                                Using DBC As DbConnection = Common.GetNewConnection()
                                    DBC.Open()
                                    Using DbCmd As DbCommand = Common.GetNewCommand(strPinSQL, DBC)
                                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, trans.CredentialID))
                                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Row("Panel_ID")))
                                        Using DR As DbDataReader = DbCmd.ExecuteReader()
                                            If DR.HasRows Then
                                                DR.Read()
                                                blnPinFound = True
                                                ' "ON" (from device type 21) sends False as the
                                                ' first argument and "OFF" (device type 22) sends
                                                ' True. When strAction is Nothing, which is the case
                                                ' for records that arrived as device type 1, the PIN
                                                ' is found but no command is sent.
                                                If strAction = "ON" Then
                                                    If Row("Device_Type") = 11 Then
                                                        Commands.ArmDisarmPartition(False, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                    ElseIf Row("Device_Type") = 16 Then
                                                        Commands.ArmDisarmArea(False, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                    End If
                                                ElseIf strAction = "OFF" Then
                                                    If Row("Device_Type") = 11 Then
                                                        Commands.ArmDisarmPartition(True, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                    ElseIf Row("Device_Type") = 16 Then
                                                        Commands.ArmDisarmArea(True, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                    End If
                                                End If
                                            End If
                                        End Using
                                        ' When the person has no intrusion user on that panel, the
                                        ' PIN is taken from the credential's site groups instead,
                                        ' choosing the group with the lowest Number because of the
                                        ' ORDER BY and TOP 1.
                                        If Not blnPinFound Then
                                            strPinSQL = "SELECT TOP 1 IntrusionUser.PIN FROM CredentialSiteGroups INNER JOIN Credential ON Credential.ID = CredentialSiteGroups.Credential_ID INNER JOIN [Group] ON [Group].ID = CredentialSiteGroups.Group_ID INNER JOIN IntrusionUser ON IntrusionUser.Number = [Group].IntrusionUserNumber WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID AND IntrusionUser.Panel_ID = @Panel_ID ORDER BY [Group].Number "
                                            ' The same command is reused: its three parameters
                                            ' stay bound and only the text changes, which works
                                            ' because the first reader was disposed before this
                                            ' second ExecuteReader.
                                            DbCmd.CommandText = strPinSQL
                                            Using DR As DbDataReader = DbCmd.ExecuteReader()
                                                If DR.HasRows Then
                                                    DR.Read()
                                                    If strAction = "ON" Then
                                                        If Row("Device_Type") = 11 Then
                                                            Commands.ArmDisarmPartition(False, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                        ElseIf Row("Device_Type") = 16 Then
                                                            Commands.ArmDisarmArea(False, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                        End If
                                                    ElseIf strAction = "OFF" Then
                                                        If Row("Device_Type") = 11 Then
                                                            Commands.ArmDisarmPartition(True, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                        ElseIf Row("Device_Type") = 16 Then
                                                            Commands.ArmDisarmArea(True, CInt(Row("Number")), CLng(DR("PIN").ToString), P.Site_ID, CType(Row("Panel_ID"), Guid))
                                                        End If
                                                    End If
                                                End If
                                            End Using
                                        End If
                                    End Using
                                    DBC.Close()
                                End Using
                            Next
                        End If
                    Case 55
                        intStatus = 61
                    Case 75
                        intStatus = 62
                    Case 76
                        intStatus = 70
                    Case 77
                        intStatus = 71
                    Case 78
                        intStatus = 73
                    Case 56
                        intStatus = 72
                    Case 79
                        intStatus = 74
                    Case 80
                        intStatus = 75
                    Case 81
                        intStatus = 76
                    Case 82
                        intStatus = 77
                    Case 83
                        intStatus = 78
                    Case 85
                        intStatus = 85
                        ' Type 85 marks the credential inactive and regenerates its packages; an
                        ' empty CredentialID makes CredentialDisabled do nothing.
                        CredentialDisabled(trans.CredentialID)
                    Case 98
                        ' Types 98 and 99 are consumed without an Alarm row or any status update;
                        ' type 98 still ran the credential lookups above because it is in that
                        ' list.
                        DoNotInsert = False
                    Case 99
                        DoNotInsert = False
                    Case 86
                        intStatus = 79
                    Case 87
                        intStatus = 81
                    Case 88
                        intStatus = 83
                    Case 89
                        intStatus = 80
                    Case 90
                        intStatus = 82
                    Case 114
                        intStatus = 149
                    Case 115
                        intStatus = 150
                    Case 116
                        intStatus = 151
                    Case 117
                        intStatus = 152
                    Case 118
                        intStatus = 153
                    Case 119
                        intStatus = 154
                    Case 120
                        intStatus = 155
                    Case 121
                        intStatus = 156
                    Case 122
                        intStatus = 1
                    Case 123
                        intStatus = 158
                    Case 124
                        ' Type 124 clears the trouble flag on the device found by the lookup and
                        ' then skips the Alarm insert and every DeviceStatus update below.
                        intStatus = 124
                        Using DBC As DbConnection = Common.GetNewConnection(),
                            DbCmd As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET TroubleStatus = 0 WHERE Device_ID = @Device_ID ", DBC)
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, AccessType_ID))
                            DBC.Open()
                            DbCmd.ExecuteNonQuery()
                            DBC.Close()
                        End Using
                        DoNotInsert = False
                    Case 125
                        intStatus = 161
                    Case 126
                        intStatus = 162
                    Case 127
                        intStatus = 163
                    Case 128
                        intStatus = 164
                    Case 129
                        intStatus = 165
                    Case 130
                        intStatus = 166
                    Case 131
                        intStatus = 167
                    Case 132
                        intStatus = 386
                    Case 133
                        intStatus = 388
                    Case 134
                        intStatus = 84
                End Select

                ' Everything from here on, including the queue messages, countdown and
                ' DeviceStatus updates, is skipped for types 98, 99 and 124.
                If DoNotInsert = True Then

                    'Assume transactions go to the alarm table.
                    If Alarm Then
                        ' Without logging settings, alarm records get status "N" and transaction
                        ' records get "C".
                        strSustainAlarmTable = "N"
                    Else
                        strSustainAlarmTable = "C"
                    End If

                    'Check Logging Filters HERE
                    'AccessType_ID will be either the panel ID or the Reader ID.
                    Dim LogSettingsID As Guid = GetTransactionSettings((If(Not Equals(AccessType_ID, Guid.Empty), AccessType_ID, P.ID)), intStatus)

                    ' When active settings exist for the device (or its door) and status, the
                    ' logging filter decides the letter instead; for transaction records an "N"
                    ' result is replaced by the response-instruction check, which gives "N" only
                    ' when instructions exist and "C" otherwise. Alarm records keep "N", "R" or
                    ' "D" as returned.
                    If Not Equals(LogSettingsID, Guid.Empty) Then
                        strSustainAlarmTable = GetTransSettingsLoggingFileter(LogSettingsID, trans.TimeStamp, P)

                        If Alarm = False Then
                            'Get Response Instructions
                            If strSustainAlarmTable = "N" Then
                                strSustainAlarmTable = GetTransSettingsResponseInstructions(LogSettingsID)
                            End If
                        End If
                    End If

                    ' The elevator messages below are queued from the status alone, before the "D"
                    ' check, so they are sent even when logging settings suppress the Alarm row.
                    Select Case intStatus
                        Case 1
                            ' For CA150EVKX panels, status 1 with a resolved credential queues the
                            ' message built by KONE.Open_DOPCOP on the parent.
                            If P.Type = Enums.PanelType.CA150EVKX Then
                                'KONE API
                                If Not Equals(trans.CredentialID, Guid.Empty) Then
                                    'Send Card Swipe message
                                    P.Parent.AddToKONEMsgQueue(KONE.Open_DOPCOP(trans.CredentialID, P))
                                End If
                            End If

                            ' For CA150EVTX panels, status 1 with a resolved credential queues a
                            ' serialized TKECardSwipeCommand, which includes intCredentialNumber
                            ' from the credential lookup.
                            If P.Type = Enums.PanelType.CA150EVTX AndAlso Not Equals(trans.CredentialID, Guid.Empty) Then
                                P.Parent.AddToTKEMsgQueue(New TKECardSwipeCommand(trans.CredentialID, intCredentialNumber, P).XSerialize)
                            End If
                        Case 2, 26
                            'KONE API
                            If P.Type = Enums.PanelType.CA150EVKX AndAlso P.SubType = 1 Then
                                P.Parent.AddToKONEMsgQueue(KONE.Dop_Message(P))
                            End If

                    End Select

                    ' "D" skips the Alarm insert, the output module send and the last-seen update;
                    ' the countdown and DeviceStatus updates after this block still run.
                    If Not strSustainAlarmTable = "D" Then

                        'insert into Alarms
                        Using DBC As DbConnection = Common.GetNewConnection(),
                            DbCmd As DbCommand = Common.GetNewCommand("INSERT INTO Alarm (ID, Credential_Number, GivenName, Surname, Type, [DateTime], Status, DateTimeDone, Site_ID, Panel_ID, TransType, AccessType_ID, Credential_ID, Person_ID, Direction, Location, DeviceType, Device_Number) " &
                                                               "VALUES (NewID(), @Credential_Number, @GivenName, @Surname, @Type, @DateTime, @Status, @DateTimeDone, @Site_ID, @Panel_ID, @TransType, @AccessType_ID, @Credential_ID, @Person_ID, @readerdirection, @Location, @DeviceType, @Device_Number)", DBC)
                            ' Blank or whitespace card numbers, and blank names, are written as
                            ' NULL rather than empty strings.
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_Number", DbDataType.NVarChar, 50, (If(String.IsNullOrWhiteSpace(trans.CardNumber), DBNull.Value, DirectCast(trans.CardNumber, Object)))))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 50, (If(Trim(strGivenName) = "", DBNull.Value, DirectCast(strGivenName, Object)))))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 50, (If(Trim(Surname) = "", DBNull.Value, DirectCast(Surname, Object)))))
                            ' Alarm records are stored with Type 1, transaction records with Type
                            ' 2.
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, (If(Alarm, 1, 2))))
                            ' DateTime and DateTimeDone both get the record time converted with
                            ' the panel's time zone.
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, trans.TimeStampToUTC(P.TimeZone)))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Status", DbDataType.NVarChar, 1, strSustainAlarmTable))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@DateTimeDone", DbDataType.DateTime, 8, trans.TimeStampToUTC(P.TimeZone)))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, intStatus))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@AccessType_ID", DbDataType.UniqueIdentifier, 16, (If((Not Equals(AccessType_ID, Guid.Empty)), DirectCast(AccessType_ID, Object), DBNull.Value))))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, (If((Not Equals(trans.CredentialID, Guid.Empty)), DirectCast(trans.CredentialID, Object), DBNull.Value))))
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, (If((Not Equals(person_ID, Guid.Empty)), DirectCast(person_ID, Object), DBNull.Value))))
                            ' Direction defaults to NULL and is only filled for reader records of
                            ' the transaction types listed below.
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@readerdirection", DbDataType.Int, 4, DBNull.Value))
                            ' Device_Number is the panel's own Number, not the device number from
                            ' the record.
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, P.Number))

                            If trans.DeviceType = 1 Then
                                Select Case trans.TransactionType
                                    Case 1 To 10, 55, 86 To 90, 123
                                        DbCmd.Parameters("@readerdirection").Value = ReaderDirection
                                End Select
                            End If
                            ' In Visual Basic a Nothing string compares equal to String.Empty, so
                            ' both an unset and an empty location are written as NULL.
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Location", DbDataType.NVarChar, 60, (If(strLocation = String.Empty, DBNull.Value, DirectCast(strLocation, Object)))))
                            ' DeviceType 0 becomes NULL and 5 is stored as 8; every other value is
                            ' stored unchanged, so 15 stays 15.
                            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@DeviceType", DbDataType.Int, 4, If(trans.DeviceType = 0, DBNull.Value, DirectCast(If(trans.DeviceType <> 5, CInt(trans.DeviceType), 8), Object))))
                            DBC.Open()
                            DbCmd.ExecuteNonQuery()
                            DBC.Close()
                        End Using

                        ' The output module receives trans.TimeStamp converted with
                        ' ToUniversalTime rather than TimeStampToUTC(P.TimeZone), and the device
                        ' number after any rewrites (for example 16 for a zero number on types 21
                        ' and 22).
                        P.Parent.OutputModuleSettings.Send(intStatus, trans.TimeStamp.ToUniversalTime, trans.DeviceNumber, strLocation, AccessType_ID, P.ID, P.Name, P.Site_ID, P.SiteCustomID, P.SiteName, trans.CredentialID, trans.CardNumber, person_ID, CustomID, strGivenName, Surname, Email)

                        ' Last-seen tracking needs a reader record with both credential and person
                        ' resolved, and only statuses 1, 24, 25, 61, 79 and 80 count as a
                        ' sighting.
                        If trans.DeviceType = 1 AndAlso Not Equals(trans.CredentialID, Guid.Empty) AndAlso Not Equals(person_ID, Guid.Empty) Then
                            Select Case intStatus
                                Case 1, 24, 25, 61, 79, 80
                                    UpdateLastSeen(person_ID, trans.CredentialID, AccessType_ID, trans.TimeStamp.ToUniversalTime, P.Site_ID)
                            End Select
                        End If

                    End If

                    ' The countdown applies to transaction type 1, including type 84 rewritten to
                    ' 1, with a resolved credential on device types 1, 12 or 13; it sits outside
                    ' the "D" check, so suppressed records still use up a limited use.
                    If trans.TransactionType = 1 AndAlso Not Equals(trans.CredentialID, Guid.Empty) AndAlso (trans.DeviceType = 1 Or trans.DeviceType = 12 Or trans.DeviceType = 13) Then
                        CredentialCountDown(P, trans.CredentialID)
                    End If

                    '=================================================================================================
                    ' When we do a trans download, or get a status for a device we need to update the
                    ' "DeviceStatus" Table with the current status code and the last trans date.
                    '=================================================================================================
                    If Not Equals(AccessType_ID, Guid.Empty) Then

                        ' IOCB records have their own mapping; IOCB statuses not listed below make
                        ' no DeviceStatus update.
                        If trans.DeviceType = 15 Then
                            Dim DoorStatus As Integer = 0
                            Dim readerStatus As Integer = 0
                            Select Case intStatus
                                ' Statuses 6 and 19 give DoorStatus 1, 7 and 18 give DoorStatus 2;
                                ' 6 and 7 give readerStatus 2, 18 and 19 give 3. So status 19 is
                                ' passed as (-1, -1, 1, 3).
                                Case 6, 7, 18, 19
                                    Select Case intStatus
                                        Case 6, 19
                                            DoorStatus = 1
                                        Case 7, 18
                                            DoorStatus = 2
                                    End Select
                                    Select Case intStatus
                                        Case 6, 7
                                            readerStatus = 2
                                        Case 18, 19
                                            readerStatus = 3
                                    End Select
                                    Status.UpdateDeviceStatus(AccessType_ID, -1, -1, DoorStatus, readerStatus, False)
                                ' deviceStatusCode defaults to 4. Status 50 passes device 1 and
                                ' reader 2; 51 passes device 4 and reader 3; 54 passes device 4
                                ' with door 1; 55 device 4 with door 2; 3 and 9 pass 4, 4 passes
                                ' 2, and 10, 14 and 15 pass 3, each with readerStatus 0.
                                Case 3, 4, 9, 10, 14, 15, 50, 51, 54, 55
                                    Dim deviceStatusCode As Integer = 4
                                    Select Case intStatus
                                        Case 50, 51
                                            Select Case intStatus
                                                Case 50
                                                    readerStatus = 2
                                                    deviceStatusCode = 1
                                                Case 51
                                                    readerStatus = 3
                                            End Select
                                            Status.UpdateDeviceStatus(AccessType_ID, deviceStatusCode, -1, -1, readerStatus, False)
                                        Case 54, 55
                                            Select Case intStatus
                                                Case 54
                                                    DoorStatus = 1
                                                Case 55
                                                    DoorStatus = 2
                                            End Select
                                            Status.UpdateDeviceStatus(AccessType_ID, deviceStatusCode, -1, DoorStatus, -1, False)
                                        Case Else
                                            Select Case intStatus
                                                Case 3, 9
                                                    deviceStatusCode = 4
                                                Case 4
                                                    deviceStatusCode = 2
                                                Case 10, 14, 15
                                                    deviceStatusCode = 3
                                            End Select
                                            Status.UpdateDeviceStatus(AccessType_ID, deviceStatusCode, -1, -1, readerStatus, False)
                                    End Select
                            End Select

                        Else

                            'As all devices are connected to the TG. we just need to update the TGs status
                            Select Case intStatus
                                ' For every other device type the record's resolved device row is
                                ' updated; Select Case takes the first matching case, so a status
                                ' is handled by exactly one branch below.
                                Case 1
                                    Status.UpdateDeviceStatus(AccessType_ID, -1, 3, -1, -1, False)

                                ' These statuses all pass 4 in the first position and -1 in the
                                ' others.
                                Case 2, 8, 24 To 42, 46, 60, 61, 72
                                    Status.UpdateDeviceStatus(AccessType_ID, 4, -1, -1, -1, False)

                                Case 6, 7, 11, 12, 16 To 19, 22, 23, 44, 45, 50 To 59

                                    ' readerStatus is chosen first, then a second Select picks the
                                    ' remaining positions; the two Selects share the same status
                                    ' values.
                                    Dim readerStatus As Integer = 0
                                    'the code below sets the reader status
                                    Select Case intStatus
                                        Case 6, 7, 11, 12, 44, 45, 58, 59
                                            readerStatus = 2

                                        Case 16 To 19, 52, 53, 56, 57
                                            readerStatus = 3

                                        Case 22
                                            readerStatus = 4

                                        Case 23
                                            readerStatus = 2
                                            ' Status 23 also queues a server package through the
                                            ' InsertServerPackage stored procedure for this panel
                                            ' and site, with RequestedAction, MemoryLocation and
                                            ' MemoryAmount chosen by whether the device type is 8.
                                            Using DBC As DbConnection = Common.GetNewConnection(),
                                                DbCmd As DbCommand = Common.GetNewCommand("[InsertServerPackage]", DBC)
                                                DbCmd.CommandType = CommandType.StoredProcedure
                                                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Guid.NewGuid()))
                                                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                                                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                                DbCmd.Parameters.Add(Common.CreateParameter("@RequestedAction", DbDataType.Int, 4))
                                                DbCmd.Parameters.Add(Common.CreateParameter("@MemoryLocation", DbDataType.NVarChar, 40))
                                                DbCmd.Parameters.Add(Common.CreateParameter("@MemoryAmount", DbDataType.Int, 4))
                                                If trans.DeviceType = 8 Then
                                                    DbCmd.Parameters("@RequestedAction").Value = 5
                                                    DbCmd.Parameters("@MemoryLocation").Value = 769
                                                    DbCmd.Parameters("@MemoryAmount").Value = 8
                                                Else
                                                    DbCmd.Parameters("@RequestedAction").Value = 6
                                                    DbCmd.Parameters("@MemoryLocation").Value = 918
                                                    DbCmd.Parameters("@MemoryAmount").Value = 5
                                                End If
                                                DBC.Open()
                                                DbCmd.ExecuteNonQuery()
                                                DBC.Close()
                                            End Using

                                        Case Else
                                            readerStatus = 0
                                    End Select
                                    ' Status 16 passes (-1, 0, 1, 3) and 17 passes (-1, 3, 2, 3).
                                    ' Status 11 on device type 8 passes (-1, 0, 1, 2) and status
                                    ' 12 on device type 8 passes (-1, 3, 2, 2); on other device
                                    ' types they pass -1 in the second position. Status 23 is the
                                    ' only one that passes True as the last argument.
                                    Select Case intStatus
                                        Case 16
                                            Status.UpdateDeviceStatus(AccessType_ID, -1, 0, 1, readerStatus, False)
                                        Case 17
                                            Status.UpdateDeviceStatus(AccessType_ID, -1, 3, 2, readerStatus, False)
                                        Case 6, 11, 19, 45, 53, 56, 58
                                            'Reader activated
                                            If trans.DeviceType = 8 AndAlso intStatus = 11 Then
                                                Status.UpdateDeviceStatus(AccessType_ID, -1, 0, 1, readerStatus, False)
                                            Else
                                                Status.UpdateDeviceStatus(AccessType_ID, -1, -1, 1, readerStatus, False)
                                            End If

                                        Case 7, 12, 18, 22, 44, 52, 57, 59
                                            'Reader deactivated
                                            If trans.DeviceType = 8 AndAlso intStatus = 12 Then
                                                Status.UpdateDeviceStatus(AccessType_ID, -1, 3, 2, readerStatus, False)
                                            Else
                                                Status.UpdateDeviceStatus(AccessType_ID, -1, -1, 2, readerStatus, False)
                                            End If

                                        Case 23
                                            Status.UpdateDeviceStatus(AccessType_ID, -1, -1, -1, readerStatus, True)
                                        Case Else
                                            Status.UpdateDeviceStatus(AccessType_ID, -1, -1, 0, readerStatus, False)
                                    End Select

                                Case Else
                                    ' Remaining statuses set only the first position: 4, 63, 64,
                                    ' 65 and 77 give 2; 10, 14, 15 and 66 give 3; 3 and 9 give 4;
                                    ' anything else gives 0.
                                    Dim tgStatus As Integer
                                    Select Case intStatus
                                        Case 4, 63, 64, 65, 77
                                            tgStatus = 2

                                        Case 10, 14, 15, 66
                                            tgStatus = 3

                                        Case 3, 9
                                            tgStatus = 4

                                        Case Else
                                            tgStatus = 0
                                    End Select

                                    Status.UpdateDeviceStatus(AccessType_ID, tgStatus, -1, -1, -1, False)

                            End Select
                        End If
                    End If
                End If

            Catch ex As Exception
                ' The full exception is logged only in debug mode, but the system log entry is
                ' always written, naming the panel and the device type, device number and
                ' transaction type of the failing record.
                If SharedValues.Debug Then _
                    ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                Commands.WriteSystemLog(P.Site_ID.ToString(), 7, "Error Processing New Transactions: '" & P.Name & "' " & Err.Number & " " & Err.Description & Environment.NewLine & "Device Type: " & trans.DeviceType & Environment.NewLine & "Device Number: " & trans.DeviceNumber & Environment.NewLine & "Transaction: " & trans.TransactionType)
            End Try

            ' These two steps sit outside the Try, so even a record that threw is appended and
            ' removed from DataPkg, which keeps the loop moving forward.
            strReturnData += strTransData

            ' Drops the record just handled: with TransactionLength 33 and 66 characters left,
            ' Mid$ from position 34 leaves the last 33.
            DataPkg = Mid$(DataPkg, P.TransactionLength + 1)

        Loop

        'insert back
        DataPkg = strReturnData
        ' DataPkg was just set to the processed records, but both strings end as Nothing, so the
        ' caller's string is Nothing after this method and Len on it gives 0.
        strReturnData = Nothing
        DataPkg = Nothing

    End Sub

    ''' <summary>
    ''' Keeps one PersonLastSeen row per person: inserts it when none exists, otherwise overwrites
    ''' credential, time, reader and site only when the new time is later to the second. Two queries
    ''' on separate connections are used, one to read and one to write.
    ''' </summary>
    Private Shared Sub UpdateLastSeen(Person_ID As Guid, Credential_ID As Guid, Reader_ID As Guid, TransDate As DateTime, Site_ID As Guid)

        Dim strSQL As String = Nothing
        Dim LastSeen As DateTime = Nothing
        Dim RecordFound As Boolean = False

        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand("SELECT LastSeen FROM PersonLastSeen WITH (NOLOCK) WHERE Person_ID = @Person_ID ", DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    DR.Read()
                    RecordFound = True
                    ' The stored value is parsed with DateTime.Parse from its converted form, so
                    ' it relies on the value's string form being parseable in the current culture.
                    LastSeen = DateTime.Parse(DR.Item("LastSeen"))
                End If
            End Using
            DBC.Close()
        End Using

        strSQL = Nothing
        If RecordFound Then
            ' Both times are cut to whole seconds before comparing, so 10:15:30.900 against a
            ' stored 10:15:30.100 compares equal and no update is made; only a strictly later
            ' second updates the row.
            If CDate(Format(TransDate, "yyyy-MM-dd HH:mm:ss")) > CDate(Format(LastSeen, "yyyy-MM-dd HH:mm:ss")) Then
                strSQL = "UPDATE PersonLastSeen SET Credential_ID = @Credential_ID, LastSeen = @LastSeen, Reader_ID = @Reader_ID, Site_ID = @Site_ID WHERE Person_ID = @Person_ID"
            End If
        Else
            ' A person with no existing row always gets one, regardless of the time.
            strSQL = "INSERT INTO PersonLastSeen (Person_ID, Credential_ID, LastSeen, Reader_ID, Site_ID) VALUES (@Person_ID, @Credential_ID, @LastSeen, @Reader_ID, @Site_ID) "
        End If


        ' strSQL stays Nothing when the stored time is the same second or later, so nothing is
        ' written.
        If Not strSQL = Nothing Then

            Using DBC As DbConnection = Common.GetNewConnection(),
                DbCmd As DbCommand = Common.GetNewCommand(strSQL, DBC)
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, Reader_ID))
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                ' LastSeen is bound as the formatted second-precision string, so fractions of a
                ' second are never stored.
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@LastSeen", DbDataType.DateTime, 8, Format(TransDate, "yyyy-MM-dd HH:mm:ss")))
                DBC.Open()
                DbCmd.ExecuteNonQuery()
                DBC.Close()
            End Using

        End If

    End Sub

    ''' <summary>
    ''' Enables the application-wide DuplicatePINS setting when the panel reports that it allows
    ''' duplicate PINs. It reads the panel serial and the current setting, polls the panel only when
    ''' the setting is still off, and never turns the setting off.
    ''' </summary>
    Private Shared Sub AllowDuplicatePINS(ByVal Panel_ID As Guid)

        Dim strAns As String = Nothing
        Dim strSerial As String = Nothing
        Dim isDuplicatePins As Boolean = False

        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand("SELECT SerialNumber, (SELECT DuplicatePINS FROM ApplicationSettings) AS DuplicatePINS FROM Panel WHERE ID = @Panel_ID", DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    DR.Read()
                    strSerial = DR.Item("SerialNumber")
                    isDuplicatePins = DR.Item("DuplicatePINS")
                End If
            End Using
            DBC.Close()
        End Using
        ' No poll is made when the panel row is missing (strSerial stays Nothing) or when
        ' DuplicatePINS is already on.
        If strSerial IsNot Nothing And isDuplicatePins = False Then
            If Status.PollPanelTypeStatus(strSerial, Nothing, &HFFED, 1, 0, strAns) Then

                ' The poll answer is passed through Utils.AscB and compared with "1"; any other
                ' answer leaves the setting unchanged.
                If Utils.AscB(strAns) = "1" Then
                    'ACU is allowing duplicate PINs so allow them in the database as well.
                    Using DBC As DbConnection = Common.GetNewConnection(),
                        DbCmd As DbCommand = Common.GetNewCommand("UPDATE ApplicationSettings SET DuplicatePINS = 1", DBC)
                        DBC.Open()
                        DbCmd.ExecuteNonQuery()
                        DBC.Close()
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks the panel and its site as having extended memory when a six-byte poll of the panel
    ''' returns a last byte in the range 7 to 12. Panels already marked, or missing from the Panel
    ''' table, are not polled.
    ''' </summary>
    Private Shared Sub CheckIfExtendedMemory(ByVal Panel_ID As Guid)

        Dim strAns As String = Nothing
        Dim strSerial As String = Nothing
        ' Starts as True so that a missing Panel row skips the poll entirely.
        Dim ExtendedMemory As Boolean = True

        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand("SELECT SerialNumber, ExtendedMemory FROM Panel WITH (NOLOCK) WHERE ID = @Panel_ID ", DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    DR.Read()
                    strSerial = DR.Item("SerialNumber")
                    ExtendedMemory = DR.Item("ExtendedMemory")
                End If
            End Using
            DBC.Close()
        End Using
        If strSerial IsNot Nothing AndAlso ExtendedMemory = False Then

            ' Reads six bytes from the panel; the condition is only true when PollPanelTypeStatus
            ' reports success.
            If Status.PollPanelTypeStatus(strSerial, Nothing, &H80F0, 6, 0, strAns) Then

                'Send back memory amount
                strAns = Utils.calcden2hex(CStr(Utils.AscB(Mid(strAns, 1, 1)))) & Utils.calcden2hex(CStr(Utils.AscB(Mid(strAns, 2, 1)))) & Utils.calcden2hex(CStr(Utils.AscB(Mid(strAns, 3, 1)))) & Utils.calcden2hex(CStr(Utils.AscB(Mid(strAns, 4, 1)))) & Utils.calcden2hex(CStr(Utils.AscB(Mid(strAns, 5, 1)))) & Utils.calcden2hex(CStr(Utils.AscB(Mid(strAns, 6, 1))))

                'Convert last two charachters and compare
                Dim decMemory As Decimal
                Dim strLastByte As String = UCase(Right(strAns, 2))
                decMemory = Utils.HexToDecimal(strLastByte)
                ' The inclusive range check means a last byte read as hex "0A" (10) or "07" (7)
                ' qualifies, while "06" or "0D" (13) leaves the flags unchanged.
                If Decimal.Compare(decMemory, 7) >= 0 AndAlso Decimal.Compare(decMemory, 12) <= 0 Then
                    Using DBC As DbConnection = Common.GetNewConnection(),
                        DbCmd As DbCommand = Common.GetNewCommand("UPDATE Panel SET ExtendedMemory = 1 WHERE ID = @Panel_ID; UPDATE Site SET ExtendedMemory = 1 FROM Site INNER JOIN Panel ON Panel.Site_ID = Site.ID WHERE Panel.ID = @Panel_ID; ", DBC)
                        DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        DBC.Open()
                        DbCmd.ExecuteNonQuery()
                        DBC.Close()
                    End Using
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Calls sp_SingleAutoDeleteOnExpiry for one person, credential and site; any exception is
    ''' swallowed and only logged in debug mode, so the caller's record processing continues.
    ''' </summary>
    Private Shared Sub DeleteExpired(ByVal Person_ID As Guid, ByVal Credential_ID As Guid, ByVal Site_ID As Guid)

        Try
            Using DBC As DbConnection = Common.GetNewConnection(),
                DbCmd As DbCommand = Common.GetNewCommand("sp_SingleAutoDeleteOnExpiry", DBC)
                DbCmd.CommandType = CommandType.StoredProcedure
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                ' Passes the same fixed principal ID that CredentialCountDown and
                ' CredentialDisabled use, plus this machine's name as the workstation.
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, -1, Environment.MachineName))
                DBC.Open()
                DbCmd.ExecuteNonQuery()
                DBC.Close()
            End Using

        Catch ex As Exception
            If SharedValues.Debug Then _
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

        End Try

    End Sub

    ''' <summary>
    ''' Reads the panel's CallbackTime, using 60 when the row is missing or the value is NULL, and
    ''' queues a CallbackTime package carrying that value for the panel and site.
    ''' </summary>
    Private Shared Sub SetCallbackTime(Panel_ID As Guid, Site_ID As Guid)

        Dim intCallbackTime As Integer = 60

        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand("SELECT CallbackTime FROM [Panel] WHERE ID = @Panel_ID", DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            DbCmd.Connection.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    DR.Read()
                    If Not IsDBNull(DR.Item("CallbackTime")) Then
                        intCallbackTime = CInt(DR.Item("CallbackTime"))
                    End If
                End If
            End Using
        End Using

        ' The value read (or the default 60) is passed in the sixth argument position of
        ' CreatePackage.
        PackagesComm.CreatePackage(Enums.PackageType.CallbackTime, CStr(150), 0, 1, String.Empty, intCallbackTime, Panel_ID, Site_ID)

    End Sub

    ''' <summary>
    ''' Decrements LimitedUses for a temporary credential at the panel's site and, when uses run
    ''' out, regenerates the credential's site packages and marks its locks dirty. Nothing happens
    ''' unless the credential is temporary at that site, has a non-null LimitedUses, and
    ''' Credential.CheckIfCardCountDownEnabled approves the panel's serial and type.
    ''' </summary>
    Private Shared Sub CredentialCountDown(ByVal P As Panel, ByVal Credential_ID As Guid)
        'Update LimitedUses
        'And Set as expired if equal to zero.

        Dim intLimitedUses As Integer

        ' Only rows with IsTemporary = 1 qualify, and TOP 1 means the While loop below sees at
        ' most one row.
        Dim strSQL As String = "SELECT TOP 1 LimitedUses FROM CredentialSettingsBySite WITH (NOLOCK) WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID AND IsTemporary = 1 "

        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand(strSQL, DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    While DR.Read()
                        If Not IsDBNull(DR.Item("LimitedUses")) Then
                            'Check limited Uses by the rule, Only Countdown if activated.
                            If Credential.CheckIfCardCountDownEnabled(P.Serial, P.Type) Then

                                ' The countdown check runs per row, after the NULL test, so
                                ' credentials with no limit never trigger the panel check.
                                intLimitedUses = DR.Item("LimitedUses")
                                ' A positive count is decremented and the owning person's
                                ' LastUpdate is stamped with the fixed principal; a count of 0 is
                                ' not written again.
                                If intLimitedUses > 0 Then
                                    'Update credentialsettingsBySite
                                    Using DBC1 As DbConnection = Common.GetNewConnection(),
                                        DBCmd1 As DbCommand = Common.GetNewCommand("UPDATE CredentialSettingsBySite SET LimitedUses = @LimitedUses WHERE CredentialSettingsBySite.Credential_ID = @Credential_ID AND CredentialSettingsBySite.Site_ID = @Site_ID; Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = (SELECT TOP 1 Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID ) ", DBC1)
                                        DBCmd1.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                        DBCmd1.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                        DBCmd1.Parameters.Add(Common.CreateParameterWithValue("@LimitedUses", DbDataType.Int, 4, intLimitedUses - 1))
                                        DBCmd1.Parameters.Add(Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                                        DBC1.Open()
                                        DBCmd1.ExecuteNonQuery()
                                        DBC1.Close()
                                    End Using
                                End If

                                ' Packages are regenerated when the count was already 0 or has
                                ' just reached 0: LimitedUses 1 is written as 0 and triggers this
                                ' step, 0 triggers it again without an update, and 3 is only
                                ' written as 2.
                                If intLimitedUses = 0 Or intLimitedUses - 1 = 0 Then
                                    strSQL = "EXEC [sp_CredentialSitePackages] @CredentialID = @Credential_ID, @SiteID = @Site_ID, @UpdateType = 'U'; EXEC sp_MarkLocksDirtyByCredential @Credential_ID; "

                                    Using DBC1 As DbConnection = Common.GetNewConnection(),
                                        DBCmd1 As DbCommand = Common.GetNewCommand(strSQL, DBC1)
                                        DBCmd1.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                        DBCmd1.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                                        DBC1.Open()
                                        DBCmd1.ExecuteNonQuery()
                                        DBC1.Close()
                                    End Using
                                End If

                            End If
                        End If
                    End While

                End If
            End Using
            DBC.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Deactivates a credential, stamps it and its person's LastUpdate with the fixed principal,
    ''' then regenerates the credential's packages and marks its locks dirty. An empty ID does
    ''' nothing, and any exception is swallowed and logged only in debug mode.
    ''' </summary>
    Private Shared Sub CredentialDisabled(ByVal Credential_ID As Guid)

        Try

            If Not Equals(Credential_ID, Guid.Empty) Then

                Dim strSQL As String

                Using DBC As DbConnection = Common.GetNewConnection(),
                    DbCmd As DbCommand = Common.GetNewCommand("UPDATE Credential SET IsActive = 0, LastUpdate = GetUTCDate(), LastUpdateBy = @PrincipalID WHERE ID = @Credential_ID; Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = (SELECT TOP 1 Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID ) ", DBC)
                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    DBC.Open()
                    DbCmd.ExecuteNonQuery()
                    DBC.Close()
                End Using

                ' Runs on a second connection after the update above has completed.
                strSQL = "EXEC [sp_CredentialPackages] @CredentialID = @Credential_ID, @UpdateType = 'U'; EXEC [sp_MarkLocksDirtyByCredential] @Credential_ID; "

                Using DBC As DbConnection = Common.GetNewConnection(),
                    DbCmd As DbCommand = Common.GetNewCommand(strSQL, DBC)
                    DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                    DBC.Open()
                    DbCmd.ExecuteNonQuery()
                    DBC.Close()
                End Using

            End If
        Catch ex As Exception
            If SharedValues.Debug Then _
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first active TransactionSettings ID configured for a device and status code, or
    ''' Guid.Empty. The caller passes the mapped status, not the raw transaction type, and either
    ''' the resolved device ID or the panel ID.
    ''' </summary>
    Private Shared Function GetTransactionSettings(Device_ID As Guid, TransType As Integer) As Guid

        Using DBC As DbConnection = Common.GetNewConnection()
            Dim sql As String = Nothing

            Select Case TransType
                'Door Code
                Case 1, 2, 24 To 30, 39, 61, 79 To 83, 158
                    ' For these door-related statuses the device ID is treated as a reader and the
                    ' settings are looked up on the door it belongs to; every other status looks
                    ' up the device ID directly.
                    sql = "SELECT TOP 1 DeviceTransaction.TransactionSettings_ID " &
                            "FROM DeviceTransaction WITH (NOLOCK) INNER JOIN TransactionSettings WITH (NOLOCK) ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " &
                            "WHERE DeviceTransaction.Device_ID = (SELECT Door.ID FROM Door WITH (NOLOCK) INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Door_ID = Door.ID WHERE DoorReaders.Reader_ID = @Device_ID ) AND DeviceTransaction.TransactionType = @TransType AND TransactionSettings.Active = 1 "
                Case Else
                    sql = "SELECT TOP 1 DeviceTransaction.TransactionSettings_ID " &
                            "FROM DeviceTransaction WITH (NOLOCK) INNER JOIN TransactionSettings WITH (NOLOCK) ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " &
                            "WHERE DeviceTransaction.Device_ID = @Device_ID AND DeviceTransaction.TransactionType = @TransType AND TransactionSettings.Active = 1 "

            End Select
            Using DbCmd As DbCommand = Common.GetNewCommand(sql, DBC)
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, TransType))
                DBC.Open()
                Using DR As DbDataReader = DbCmd.ExecuteReader
                    If DR.HasRows Then
                        DR.Read()
                        Return DR.Item("TransactionSettings_ID")
                    End If
                End Using
                DBC.Close()
            End Using
        End Using
        ' Reached when no active settings row exists, which makes the caller keep its default
        ' status letter.
        Return Guid.Empty

    End Function

    ''' <summary>
    ''' Decides the status letter from the logging filter tied to a TransactionSettings ID: no
    ''' filter or no time zone gives "N", a filter with the fixed time-zone ID always uses its On
    ''' settings, and otherwise ScheduleOn picks the On or Off settings for the record's time. The
    ''' result is returned as Object holding a String.
    ''' </summary>
    Private Shared Function GetTransSettingsLoggingFileter(TransSetting_ID As Guid, TransDate As Date, P As Panel) As Object

        Dim TimeZoneID As Guid = Guid.Empty
        Dim LoggingSettingsOn_ID As Guid = Guid.Empty
        Dim LoggingSettingsOff_ID As Guid = Guid.Empty
        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand("SELECT TOP 1 LoggingFilter.TimeZone_ID, LoggingFilter.LoggingSettingsOn_ID, LoggingFilter.LoggingSettingsOff_ID FROM LoggingFilter WITH (NOLOCK) WHERE LoggingFilter.TransactionSettings_ID = @TransSetting_ID ", DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@TransSetting_ID", DbDataType.UniqueIdentifier, 16, TransSetting_ID))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    While DR.Read
                        TimeZoneID = DR.Item("TimeZone_ID")
                        LoggingSettingsOn_ID = DR.Item("LoggingSettingsOn_ID")
                        LoggingSettingsOff_ID = DR.Item("LoggingSettingsOff_ID")
                    End While
                End If

            End Using
            DBC.Close()
        End Using

        ' Guid.Empty here means no filter row was found, or one with an empty time zone.
        If Not Equals(TimeZoneID, Guid.Empty) Then
            ' This fixed time-zone ID skips the schedule check and always applies the On settings.
            If TimeZoneID = New Guid("846E966E-2400-2400-2400-2400846E966E") Then
                Return GetLoggingSettings(LoggingSettingsOn_ID)
            Else
                ' ScheduleOn returns Object holding a Boolean, which the If converts; True selects
                ' the On logging settings, False the Off ones.
                If ScheduleOn(TimeZoneID, TransDate, P) Then
                    Return GetLoggingSettings(LoggingSettingsOn_ID)
                Else
                    Return GetLoggingSettings(LoggingSettingsOff_ID)
                End If
            End If
        Else
            Return "N"
        End If

    End Function

    ''' <summary>
    ''' Returns True when any active schedule of the time zone covers the record's time. It first
    ''' checks whether the record's date is a site holiday, which makes the schedules' holiday start
    ''' and stop columns apply instead of that weekday's columns.
    ''' </summary>
    Private Shared Function ScheduleOn(ByVal TZ_ID As Guid, TransDate As DateTime, P As Panel) As Object

        Dim HolidayType As Integer
        Dim StartHour As Integer
        Dim StopHour As Integer
        Dim StartMinute As Integer
        Dim StopMinute As Integer
        Dim HolidayFound As Boolean = False
        ' When the parent is DGA or the panel's FirmwareVersion is at least 9.47, holidays may
        ' span a date range, fixed or recurring yearly by month and day; otherwise only single-day
        ' holidays with no end date match. Both branches also return holidays with no HolidayDate,
        ' which the loop below evaluates as weekday-based rules.
        Dim strSQL As String = "IF @IsDGA = 1 OR (SELECT TOP 1 FirmwareVersion FROM Panel WHERE Deleted = 0 and ID = @Panel_ID) >= 9.47 BEGIN SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @TransDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @TransDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @TransDate) AND Holiday.RecurrenceMode = 1) OR (Holiday.HolidayDate IS NULL) OR (@TransDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, @TransDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) AND DATEPART(DAY, @TransDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) END ELSE BEGIN SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @TransDate AND Holiday.RecurrenceMode = 0 AND Holiday.HolidayEndDate IS NULL) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @TransDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @TransDate) AND Holiday.RecurrenceMode = 1 AND Holiday.HolidayEndDate IS NULL) OR (Holiday.HolidayDate IS NULL)) END "

        Using DBC As DbConnection = Common.GetNewConnection(),
                    DbCmd As DbCommand = Common.GetNewCommand(strSQL, DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
            ' Only the date part of the record is sent, so the SQL compares whole days.
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@TransDate", DbDataType.DateTime, 8, Format(TransDate.Date, "yyyy-MM-dd")))
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@IsDGA", DbDataType.Bit, 1, P.Parent.IsDGA))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    While DR.Read()
                        ' A row with a HolidayDate already matched in SQL, so the first such row
                        ' sets HolidayType and ends the search.
                        If Not IsDBNull(DR.Item("HolidayDate")) Then
                            HolidayType = DR.Item("HolidayType")
                            HolidayFound = True
                            Exit While
                        Else
                            ' Rows without a date only count when RecurrenceMode is 2 (a weekday
                            ' of a given week in a month); other modes without a date are ignored.
                            If DR.Item("RecurrenceMode") = 2 Then
                                ' The year comes from the current clock, not the record: when the
                                ' current month is past RecurrenceMonth the next year is used,
                                ' otherwise this year, always starting from the 1st of that month.
                                Dim _holidayDateTime As DateTime = New DateTime(If(Now.Month > DR.Item("RecurrenceMonth"), (Now.Year + 1), Now.Year), CInt(DR.Item("RecurrenceMonth")), 1)

                                If _holidayDateTime.DayOfWeek <> DR.Item("RecurrenceDay") Then
                                    Do While _holidayDateTime.DayOfWeek <> DR.Item("RecurrenceDay")
                                        _holidayDateTime = _holidayDateTime.AddDays(1)
                                    Loop
                                End If
                                ' The loop above moves to the first matching weekday, then whole
                                ' weeks are added: if the 1st is a Tuesday and RecurrenceDay is 4
                                ' (Thursday), the date moves to the 3rd, and RecurrenceWeek 4 adds
                                ' 21 days to reach the 24th.
                                _holidayDateTime = _holidayDateTime.AddDays(7 * (DR.Item("RecurrenceWeek") - 1))

                                ' Week 5 means the last such weekday: continuing the example, the
                                ' 3rd plus 28 days is the 31st, and in a 30-day month that rolls
                                ' into the next month, so 7 days are taken back to give the 24th.
                                If DR.Item("RecurrenceWeek") = 5 Then
                                    If _holidayDateTime.Month <> DR.Item("RecurrenceMonth") Then
                                        _holidayDateTime = _holidayDateTime.AddDays(-7)
                                    End If
                                End If

                                ' Matches only when the computed date equals the record's date;
                                ' the first matching rule sets HolidayType.
                                If _holidayDateTime = CDate(Format(TransDate.Date, "yyyy-MM-dd")) Then
                                    HolidayType = DR.Item("HolidayType")
                                    HolidayFound = True
                                    Exit While
                                End If
                            End If
                        End If
                    End While
                End If
            End Using
            DBC.Close()
        End Using

        ' Every schedule of the time zone except the default-off one is checked, and the first row
        ' that covers the record's time makes the result True.
        Dim strSQL2 As String = "SELECT * FROM Schedule WHERE TimeZone_ID = @TimeZone_ID AND IsDefaultOffSchedule = 0 "
        Dim dt As New DataTable
        Dim isOn As Boolean

        Try

            Using DbCmd As DbCommand = Common.GetNewCommand(strSQL2)
                DbCmd.Parameters.Add(Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, TZ_ID))
                Common.FillDataTable(DbCmd, dt)
            End Using

            For Each Row As DataRow In dt.Rows
                If HolidayFound Then
                    ' HolidayType 0, 1 and 2 select the Holiday1, Holiday2 and Holiday3 start and
                    ' stop columns; a NULL column counts as 00:00.
                    Select Case CInt(HolidayType)
                        Case 0 'Holiday1
                            If Not IsDBNull(Row.Item("Holiday1Start")) Then
                                StartHour = DatePart("h", Row.Item("Holiday1Start"))
                                StartMinute = DatePart("n", Row.Item("Holiday1Start"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("Holiday1Stop")) Then
                                StopHour = DatePart("h", Row.Item("Holiday1Stop"))
                                StopMinute = DatePart("n", Row.Item("Holiday1Stop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case 1 'Holiday2
                            If Not IsDBNull(Row.Item("Holiday2Start")) Then
                                StartHour = DatePart("h", Row.Item("Holiday2Start"))
                                StartMinute = DatePart("n", Row.Item("Holiday2Start"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("Holiday2Stop")) Then
                                StopHour = DatePart("h", Row.Item("Holiday2Stop"))
                                StopMinute = DatePart("n", Row.Item("Holiday2Stop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case 2 'Holiday3
                            If Not IsDBNull(Row.Item("Holiday3Start")) Then
                                StartHour = DatePart("h", Row.Item("Holiday3Start"))
                                StartMinute = DatePart("n", Row.Item("Holiday3Start"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("Holiday3Stop")) Then
                                StopHour = DatePart("h", Row.Item("Holiday3Stop"))
                                StopMinute = DatePart("n", Row.Item("Holiday3Stop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                    End Select
                Else
                    ' Without a holiday, the columns for the record's weekday are used, with NULL
                    ' again counting as 00:00.
                    Select Case TransDate.DayOfWeek
                        Case DayOfWeek.Sunday
                            If Not IsDBNull(Row.Item("SundayStart")) Then
                                StartHour = DatePart("h", Row.Item("SundayStart"))
                                StartMinute = DatePart("n", Row.Item("SundayStart"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("SundayStop")) Then
                                StopHour = DatePart("h", Row.Item("SundayStop"))
                                StopMinute = DatePart("n", Row.Item("SundayStop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case DayOfWeek.Monday
                            If Not IsDBNull(Row.Item("MondayStart")) Then
                                StartHour = DatePart("h", Row.Item("MondayStart"))
                                StartMinute = DatePart("n", Row.Item("MondayStart"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("MondayStop")) Then
                                StopHour = DatePart("h", Row.Item("MondayStop"))
                                StopMinute = DatePart("n", Row.Item("MondayStop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case DayOfWeek.Tuesday
                            If Not IsDBNull(Row.Item("TuesdayStart")) Then
                                StartHour = DatePart("h", Row.Item("TuesdayStart"))
                                StartMinute = DatePart("n", Row.Item("TuesdayStart"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("TuesdayStop")) Then
                                StopHour = DatePart("h", Row.Item("TuesdayStop"))
                                StopMinute = DatePart("n", Row.Item("TuesdayStop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case DayOfWeek.Wednesday
                            If Not IsDBNull(Row.Item("WednesdayStart")) Then
                                StartHour = DatePart("h", Row.Item("WednesdayStart"))
                                StartMinute = DatePart("n", Row.Item("WednesdayStart"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("WednesdayStop")) Then
                                StopHour = DatePart("h", Row.Item("WednesdayStop"))
                                StopMinute = DatePart("n", Row.Item("WednesdayStop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case DayOfWeek.Thursday
                            If Not IsDBNull(Row.Item("ThursdayStart")) Then
                                StartHour = DatePart("h", Row.Item("ThursdayStart"))
                                StartMinute = DatePart("n", Row.Item("ThursdayStart"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("ThursdayStop")) Then
                                StopHour = DatePart("h", Row.Item("ThursdayStop"))
                                StopMinute = DatePart("n", Row.Item("ThursdayStop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case DayOfWeek.Friday
                            If Not IsDBNull(Row.Item("FridayStart")) Then
                                StartHour = DatePart("h", Row.Item("FridayStart"))
                                StartMinute = DatePart("n", Row.Item("FridayStart"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("FridayStop")) Then
                                StopHour = DatePart("h", Row.Item("FridayStop"))
                                StopMinute = DatePart("n", Row.Item("FridayStop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                        Case DayOfWeek.Saturday
                            If Not IsDBNull(Row.Item("SaturdayStart")) Then
                                StartHour = DatePart("h", Row.Item("SaturdayStart"))
                                StartMinute = DatePart("n", Row.Item("SaturdayStart"))
                            Else
                                StartHour = 0
                                StartMinute = 0
                            End If

                            If Not IsDBNull(Row.Item("SaturdayStop")) Then
                                StopHour = DatePart("h", Row.Item("SaturdayStop"))
                                StopMinute = DatePart("n", Row.Item("SaturdayStop"))
                            Else
                                StopHour = 0
                                StopMinute = 0
                            End If
                    End Select
                End If

                ' Start and stop both 00:00 means the row has no window and the loop moves on. A
                ' start later than the stop is an overnight window: with 22:00 to 06:00, 23:10 and
                ' 05:59 are on and 12:00 is not. A normal window excludes its start minute and
                ' includes its stop minute: with 08:00 to 17:00, 08:00 is off, 08:01 and 17:00 are
                ' on.
                If StartHour = 0 And StartMinute = 0 And StopHour = 0 And StopMinute = 0 Then
                ElseIf StartHour > StopHour Or (StartHour = StopHour And StartMinute > StopMinute) Then
                    If TransDate.Hour > StartHour Or (TransDate.Hour = StartHour And TransDate.Minute >= StartMinute) Then
                        isOn = True
                        Exit For
                    ElseIf TransDate.Hour < StopHour Or (TransDate.Hour = StopHour And TransDate.Minute < StopMinute) Then
                        isOn = True
                        Exit For
                    Else
                        Continue For
                    End If
                ElseIf (TransDate.Hour > StartHour Or (TransDate.Hour = StartHour And TransDate.Minute > StartMinute)) AndAlso (TransDate.Hour < StopHour Or (TransDate.Hour = StopHour And TransDate.Minute <= StopMinute)) Then
                    isOn = True
                    Exit For
                Else
                    Continue For
                End If
            Next
        Catch ex As Exception
            ' The exception is rethrown to the caller; the Finally still disposes the table.
            Throw ex
        Finally
            dt.Dispose()
        End Try
        ' Stays False when the time zone has no schedules or none covers the record's time.
        Return isOn

    End Function

    ''' <summary>
    ''' Maps the LoggingSettings Type of the given ID to a status letter: 0 gives "N", 1 gives "R",
    ''' 2 gives "D". A missing row or any other Type gives "N", and only the first row is read.
    ''' </summary>
    Private Shared Function GetLoggingSettings(ByVal Settings_ID As Guid) As Object

        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand("SELECT TOP 1 LoggingSettings.Type FROM LoggingSettings WITH (NOLOCK) WHERE LoggingSettings.ID = @Settings_ID ", DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@Settings_ID", DbDataType.UniqueIdentifier, 16, Settings_ID))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    While DR.Read()
                        Select Case DR.Item("Type")
                            Case 0
                                Return "N"
                            Case 1
                                Return "R"
                            Case 2
                                Return "D"
                        End Select
                    End While
                End If
            End Using
            DBC.Close()
        End Using

        Return "N"

    End Function

    ''' <summary>
    ''' Returns "N" when the first response instruction of the settings has a non-empty location, a
    ''' non-empty instruction, a map, at least one contact or at least one emergency contact, and
    ''' "C" otherwise. When there is no response instruction at all the result is "C", so a
    ''' transaction record stays in "C".
    ''' </summary>
    Private Shared Function GetTransSettingsResponseInstructions(ByVal TransSetting_ID As Guid) As Object

        Using DBC As DbConnection = Common.GetNewConnection(),
            DbCmd As DbCommand = Common.GetNewCommand("SELECT ResponseInstruction.Location, ResponseInstruction.Instruction, ResponseInstruction.Map_ID, (SELECT COUNT(Contact_ID) " &
                 " FROM ResponseInstructionContacts WITH (NOLOCK) WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS Contact, " &
                 " (SELECT COUNT(ID) FROM EmergencyContact WITH (NOLOCK) WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS EmergencyContact " &
                 " FROM ResponseInstruction WITH (NOLOCK) WHERE ResponseInstruction.TransactionSettings_ID = @TransSetting_ID ", DBC)
            DbCmd.Parameters.Add(Common.CreateParameterWithValue("@TransSetting_ID", DbDataType.UniqueIdentifier, 16, TransSetting_ID))
            DBC.Open()
            Using DR As DbDataReader = DbCmd.ExecuteReader()
                If DR.HasRows Then
                    While DR.Read()
                        ' The decision is taken on the first row read and returned at once, so
                        ' later rows for the same settings are never examined.
                        If CBool((Not IsDBNull(DR.Item("Location")) AndAlso Not (DR.Item("Location") = "")) Or
                             (Not IsDBNull(DR.Item("Instruction")) AndAlso Not (DR.Item("Instruction") = "")) Or
                             Not IsDBNull(DR.Item("Map_ID")) Or
                             DR.Item("Contact") > 0 Or
                             DR.Item("EmergencyContact") > 0) Then

                            Return "N"
                        Else
                            Return "C"
                        End If
                    End While
                End If

            End Using
            DBC.Close()
        End Using

        Return "C"

    End Function

End Class
