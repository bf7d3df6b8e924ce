Partial Friend Class DisasterRecovery

#Region "ACU Disaster Recovery"

    ''' <summary>
    ''' Reads each group of panel memory with PollEpromStatus and writes it back to this panel's
    ''' rows. Each step logs its start, success and failure separately, and a failed read skips only
    ''' that step.
    ''' </summary>
    Public Shared Sub ACUDisasterRecovery(ByVal SerialNumber As String, ByVal Panel_ID As Guid, ByVal Panel_Type As Enums.PanelType, ByVal Options As String, ByVal Site_ID As Guid)

        ' Assigning Nothing to an Integer in VB gives 0, so each count starts at 0 and keeps that
        ' value unless the panel type below sets it. Door types leave NumFloors at 0. The elevator
        ' types leave NumDoors, NumInputs and NumAuxOutputs at 0, so any loop or byte count built
        ' from those is empty on that path.
        Dim NumDoors As Integer = Nothing
        Dim NumInputs As Integer = Nothing
        Dim NumAuxOutputs As Integer = Nothing
        Dim NumReaders As Integer = Nothing
        Dim NumFloors As Integer = Nothing
        ' PollACU holds only the outcome of the most recent panel read. Each step overwrites it
        ' just before testing it, so a step never sees an earlier step's result. The exceptions
        ' are the places where several reads happen in a row before a single test.
        Dim PollACU As Boolean = False
        ' vResult receives each read's bytes. The code treats it as a string with one character
        ' per panel byte and decodes each byte with AscB(Mid(...)). It is set back to Nothing
        ' before most reads, so the previous step's bytes are not decoded again.
        Dim vResult As String = Nothing
        ' Item is passed to every read and cleared along with vResult between steps. Nothing in
        ' this method reads what it holds.
        Dim Item As String = Nothing
        Dim Value As String = Nothing
        ' SQL holds the statement text for the steps that build an UPDATE or INSERT by
        ' concatenation. Each step assigns it afresh before appending, so no text carries over
        ' from one step to the next.
        Dim SQL As String = Nothing
        ' RTEDec holds a single byte value as a number for calcdec2bin. It is used first for the
        ' reader RTE byte and then for each of the two DIP switch bytes in turn.
        Dim RTEDec As Long

        ' Log levels follow one pattern: 15 at start, 12 before each step, 20 when it succeeds and
        ' 11 when it fails.
        Commands.WriteSystemLog(Site_ID.ToString, 15, "Disaster Recovery Process Starting")

        ' The counts set here decide how many bytes each read asks for and how many rows are
        ' updated. Elevator types leave NumDoors and NumInputs at 0.
        Select Case Panel_Type

            ' The two largest door panels share 16 inputs and 16 auxiliary outputs and differ only
            ' in door and reader count. With 8 doors, CA8000 asks for 120 bytes of door names and
            ' 8 bytes each of relay, mode and extended timers. CA4000 asks for 60 and 4. Both pass
            ' the door-count tests that gate the IOCB, global I/O and DIP switch steps further
            ' down.
            Case Enums.PanelType.CA8000
                NumDoors = 8
                NumReaders = 8
                NumInputs = 16
                NumAuxOutputs = 16

            ' With 4 doors this type passes NumDoors > 2, so it gets the IOCB timer, rule and
            ' schedule steps. It also passes NumDoors > 1, so it gets global I/O and DIP switches.
            Case Enums.PanelType.CA4000
                NumDoors = 4
                NumReaders = 4
                NumInputs = 16
                NumAuxOutputs = 16

            ' With two doors this type fails the NumDoors > 2 test and skips every IOCB step. It
            ' still passes NumDoors > 1, so global I/O rules and DIP switches are restored. Its 4
            ' auxiliary outputs mean 60 bytes of output names are read.
            Case Enums.PanelType.CA200
                NumDoors = 2
                NumReaders = 2
                NumInputs = 8
                NumAuxOutputs = 4

            ' One door fails both NumDoors > 2 and NumDoors > 1, so these types restore no IOCB
            ' settings, no global I/O and no DIP switches. The reader count of 2 is what the
            ' reader schedule and group access calls at the end receive.
            Case Enums.PanelType.CA100, Enums.PanelType.SDAC
                NumDoors = 1
                NumReaders = 2
                NumInputs = 2
                NumAuxOutputs = 1

            ' Elevator types set only readers and floors. The floor count of 40 goes to the floor
            ' schedule and elevator group access calls, and the reader count to the reader
            ' schedules. NumDoors stays 0.
            Case Enums.PanelType.EC1000
                NumReaders = 2
                NumFloors = 40

            ' This has the same shape as EC1000 but with 16 floors instead of 40, so the floor
            ' schedule and group access calls get the smaller count.
            Case Enums.PanelType.EC2000
                NumReaders = 2
                NumFloors = 16

            ' The wireless types set 8 doors but 0 inputs and 0 outputs. Every input, output and
            ' IOCB step below also names these two types and skips them, so the zero counts are
            ' not what keeps those steps from running.
            Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN
                NumDoors = 8
                NumReaders = 8
                NumInputs = 0
                NumAuxOutputs = 0

            ' These types and any unknown type return after the start log but before any work, so
            ' no finish entry is written.
            Case Enums.PanelType.DSCPC1616, Enums.PanelType.DSCPC1832, Enums.PanelType.DSCPC1864, Enums.PanelType.DSCMaxsys, Enums.PanelType.DMPXR550
                ' The option restores come after this Select, so these types get no schedules,
                ' holidays or credentials either, whatever Options holds.
                Exit Sub

            Case Else
                Exit Sub

        End Select


        ' "2" restores schedules and holidays, "4" credentials, and "6" all three. Any other value
        ' skips them.
        Select Case Options

            ' Options is matched as exact text, so a value such as "02" or " 2" matches no case
            ' and nothing is restored. Schedules are restored before holidays in both the "2" case
            ' and the "6" case.
            Case "2"
                DRSchedules(Site_ID, SerialNumber)
                DRHolidays(Site_ID, SerialNumber)

            ' Credentials are passed Panel_ID as well as the site and serial. The schedule and
            ' holiday restores get only the site and serial number.
            Case "4"
                DRCredentials(Panel_ID, Site_ID, SerialNumber)

            ' "6" makes the same calls as "2" followed by "4", in that order, so credentials come
            ' last when all three are chosen.
            Case "6"
                DRSchedules(Site_ID, SerialNumber)
                DRHolidays(Site_ID, SerialNumber)
                DRCredentials(Panel_ID, Site_ID, SerialNumber)

        End Select

        ' This method writes no start or completion entries of its own for the option restores
        ' above. Its per-step logging begins with the unit name.
        Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Access Control Unit Name")

        ' Only the first 14 characters are used as the name, after carriage returns and NUL bytes
        ' are removed.
        PollACU = Status.PollEpromStatus(SerialNumber, Item, &HC0, 15, 0, vResult)

        ' A successful read with a blank name still counts as a success: nothing is written, and
        ' the completed entry is logged below.
        If PollACU = True Then
            Value = Mid(vResult, 1, 14).Replace(vbCr, "")
            Value = Value.Replace(Chr(0), "")
            ' The blank test trims both ends, but the stored name is trimmed only at the end, so
            ' leading spaces from the panel stay in Panel.Name.
            If Value.Trim() <> "" Then
                ' This update passes its values as parameters, unlike most statements further
                ' down. The name goes as NVarChar of size 50 and the panel ID as a
                ' uniqueidentifier.
                Using SQLConnection = DAL.Common.GetNewConnection()
                    Using SQLCommand = DAL.Common.GetNewCommand("UPDATE Panel Set Name = @Name WHERE ID = @Panel_ID ", SQLConnection)
                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DAL.DbDataType.NVarChar, 50, Value.TrimEnd()))
                        ' GetNewCommand only attaches the connection to the command and does not
                        ' open it, so Open has to come before ExecuteNonQuery.
                        SQLConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLConnection.Close()
                    End Using
                End Using
            End If

            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Access Control Unit Name")

        Else

            ' A failed name read skips only this step. The method goes on to the steps for the
            ' panel type.
            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Access Control Unit Name")

        End If

        ' This relies on the enum's numeric order. Types whose value is not above CA100 take the
        ' door path, and all others that reach here take the elevator path.
        Select Case Panel_Type

            Case Is <= Enums.PanelType.CA100


                ' Value must be cleared before each block that appends to it, or the previous
                ' block's digits would shift every position.
                vResult = Nothing
                ' Item is cleared with vResult and Value so that the door name read starts from
                ' the same empty buffers as every other step.
                Item = Nothing
                Value = Nothing
                ' DoorCounter is a 1-based running index shared by many steps. Depending on the
                ' step it is a door, input, output, reader or rule number, or a character
                ' position. It is reset to 1 between steps, and several later steps rely on that
                ' reset before their first use.
                Dim DoorCounter As Integer = 1

                ' The eight slots cover the largest door count. Slots for doors whose name read
                ' fails stay Nothing.
                Dim DoorNames(7) As String

                'Door Name (15 bytes) 0xA00, Doors is 15 Bytes each

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Name")

                ' Names are 15 bytes each, so CA4000 reads 60 bytes. Chunk n fills DoorNames(n-1).
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &HA00, NumDoors * 15, 0, vResult)


                ' In VB, comparing a string to Nothing treats Nothing as "", so an empty result
                ' counts as no data.
                If PollACU = True AndAlso vResult <> Nothing Then

                    ' The loop walks the result 15 characters at a time, so the number of chunks
                    ' follows the length actually returned rather than NumDoors. For CA200, a
                    ' 30-character result gives two chunks, starting at characters 1 and 16.
                    For i As Integer = 1 To Len(vResult) Step 15
                        ' Carriage returns are removed first and NUL padding next. A name stored
                        ' as "Front" followed by ten NUL bytes becomes "Front".
                        Value = Mid(vResult, i, 15).Replace(vbCr, "")
                        Value = Value.Replace(Chr(0), "")
                        If Value <> Chr(32) Or Value <> "" Then DoorNames(DoorCounter - 1) = Value
                        ' The counter advances for every chunk, even one that yields nothing, so
                        ' each later name still lands in its own door's slot.
                        DoorCounter += 1
                    Next

                    ' Nothing is written to the database in this step. The names are held in
                    ' DoorNames until the door update further down.
                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Name")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Name")

                End If

                vResult = Nothing
                Item = Nothing
                Value = Nothing
                ' The relay step does not use DoorCounter itself. The door update later walks the
                ' relay string with its own freshly reset counter.
                DoorCounter = 1

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Relay Unlock Timer")

                ' RelayUnlockTime stays Nothing when the read fails. The door update later cuts
                ' each door's value out of it by character position.
                Dim RelayUnlockTime As String = Nothing

                ' One byte is read per door starting at 0x311, so a full-length result holds
                ' NumDoors two-digit entries.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H311, NumDoors, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    ' The loop runs over the length returned, and no comma follows the last byte.
                    ' Four doors give "05,10,03,07", which is 11 characters.
                    For i As Integer = 1 To Len(vResult)

                        ' Each byte becomes two digits plus a comma, e.g. "05,10,03", so door n's
                        ' value starts at character 3n-2. The door update at the end reads it back
                        ' with Mid(..., DoorCounter, 3) and advances DoorCounter by 3.
                        RelayUnlockTime = RelayUnlockTime & ZPad(AscB(Mid(vResult, i, 1)), 2) & IIf(i = Len(vResult), "", ",")

                    Next

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Relay Unlock Timer")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Relay Unlock Timer")

                End If

                ' Value is not cleared here. It is still Nothing from the earlier reset, because
                ' the relay block builds RelayUnlockTime instead, and the held-open block appends
                ' to Value.
                vResult = Nothing
                Item = Nothing
                DoorCounter = 1

                ' A Long array starts with 0 in every slot. If the held-open read fails, each
                ' door's DoorHeldOpenTime is therefore written as '0' rather than as an empty
                ' value.
                Dim DoorHeldOpenTime(7) As Long

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Held Open Timer")

                ' The read is always 16 bytes, low parts then high parts, whatever the door count.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H401, 16, 0, vResult)

                ' HexValue is declared here and used again in the IOCB rule step, where it holds
                ' decimal text instead.
                Dim HexValue As String

                If PollACU = True AndAlso vResult <> Nothing Then

                    For i As Integer = 1 To Len(vResult)

                        ' With 16 bytes, Value becomes 16 three-digit numbers joined by commas, 63
                        ' characters in all, such as "044,000,...". This fixed width is what lets
                        ' the loop below find byte n by position alone.
                        Value = Value & ZPad(AscB(Mid(vResult, i, 1)), 3) & IIf(i = Len(vResult), "", ",")

                    Next


                    ' Only NumDoors doors are decoded, although all 16 bytes are read. For CA200,
                    ' the low and high bytes of doors 3 to 8 are ignored.
                    For i As Integer = 1 To NumDoors

                        ' Door i's held-open time spans two bytes: byte i is the low part and byte
                        ' i+8 the high part. In Value each byte takes 4 characters, so position
                        ' 4i+28 lands on the comma before byte i+8, and 4i-4 on the comma before
                        ' byte i. Door 1 starts at 1 because there is no comma before byte 1. For
                        ' example, high byte 1 and low byte 44 give Hex "1" & "2C" = "12C", which
                        ' is 300.
                        HexValue = Hex(CType(Mid(Value, (i * 4) + 28, 4).Replace(",", ""), String)) & ZPad(Hex(CType(Mid(Value, If(i = 1, i, ((i * 4) - 4)), 4).Replace(",", ""), String)), 2)
                        ' DoorCounter - 1 equals i - 1 in this loop, because both start at 1 and
                        ' rise together.
                        DoorHeldOpenTime(DoorCounter - 1) = HexToDecimal(HexValue)
                        DoorCounter += 1

                    Next

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Held Open Timer")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Held Open Timer")

                End If

                vResult = Nothing
                Item = Nothing
                Value = Nothing
                ' Value is cleared here because the held-open block filled it, and the mode step
                ' that follows must not inherit its text.
                DoorCounter = 1

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Mode")

                ' There are eight mode slots, one per possible door. Slots past NumDoors, and
                ' slots whose byte matches no case, stay Nothing.
                Dim OperationMode(7) As String

                ' Panel codes are mapped to stored mode values 0-5. Note that 128 maps to 2. A
                ' byte not listed leaves the slot Nothing, which joins the SQL as an empty string.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H411, NumDoors, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    For i As Integer = 1 To Len(vResult)

                        ' AscB returns the numeric value of the single character, 0 to 255, and
                        ' that number is matched against the case values.
                        Select Case AscB(Mid(vResult, i, 1))

                            ' CByte parses the quoted text as a number, so "000", "001" and "002"
                            ' are simply the byte values 0, 1 and 2, and the leading zeros change
                            ' nothing.
                            Case CByte("000") 'CardOnly
                                OperationMode(i - 1) = "0"

                            Case CByte("001") 'PinOnly
                                OperationMode(i - 1) = "1"

                            ' Panel code 128 sits between codes 1 and 2 in the stored order. As a
                            ' result a panel code of 2 is stored as "3", not "2", and code 4 is
                            ' stored as "5".
                            Case CByte("128") 'PinOrCard
                                OperationMode(i - 1) = "2"

                            Case CByte("002") 'PinAndCard
                                OperationMode(i - 1) = "3"

                            Case CByte("003") 'CardThenPin
                                OperationMode(i - 1) = "4"

                            Case CByte("004") 'PinThenCard
                                OperationMode(i - 1) = "5"

                        End Select

                    Next

                    ' The step is logged as completed even if some bytes matched no case and left
                    ' their slot Nothing.
                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Mode")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Mode")

                End If


                vResult = Nothing
                Item = Nothing
                Value = Nothing
                DoorCounter = 1

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Extended Entry Timer")

                ' This is built like RelayUnlockTime, as two-digit entries separated by commas,
                ' and read back per door using the same DoorCounter positions.
                Dim Door_AccessibilityDoorExtendedEntryTime As String = Nothing

                ' The extended entry times start at 0x6E0 with one byte per door. The extended
                ' held-open block at 0x6E8 starts eight bytes later, so each block has room for
                ' eight doors.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H6E0, NumDoors, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    For i As Integer = 1 To Len(vResult)

                        ' Each byte is zero-padded to two digits, so a value of 7 becomes "07".
                        ' From "07,15", door 2 is read back as "15".
                        Door_AccessibilityDoorExtendedEntryTime = Door_AccessibilityDoorExtendedEntryTime & ZPad(AscB(Mid(vResult, i, 1)), 2) & IIf(i = Len(vResult), "", ",")

                    Next

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Extended Entry Timer")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Extended Entry Timer")

                End If

                ' Value is not reset here because neither extended timer step touches it. It is
                ' still Nothing from the reset before the extended entry step.
                vResult = Nothing
                Item = Nothing
                DoorCounter = 1

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Extended Door Held Open")

                Dim Door_AccessibilityDoorExtendedDoorHeldOpenTime As String = Nothing

                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H6E8, NumDoors, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    For i As Integer = 1 To Len(vResult)

                        ' This string is written to AccessibilityDoorHeldOpenTime in the door
                        ' update below. The 0x6E0 string goes to AccessibilityRelayUnlockTime.
                        Door_AccessibilityDoorExtendedDoorHeldOpenTime = Door_AccessibilityDoorExtendedDoorHeldOpenTime & ZPad(AscB(Mid(vResult, i, 1)), 2) & IIf(i = Len(vResult), "", ",")

                    Next

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Extended Door Held Open")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Extended Door Held Open")

                End If

                vResult = Nothing
                Item = Nothing
                DoorCounter = 1

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")

                ' Both arrays hold strings, so each AscB result is stored as its decimal text,
                ' such as "3". The door update compares that text with "0".
                Dim ForcedEntry(7) As String
                Dim DoorHeldOpenOutput(7) As String

                ' Bytes 1-8 are each door's forced-entry output number and bytes 9-16 its
                ' held-open output number. A value of 0 is stored as NULL below.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H470, 16, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    ' The loop covers eight doors whatever NumDoors is, because the block holds
                    ' eight forced-entry bytes followed by eight held-open bytes.
                    For i As Integer = 1 To 8

                        ForcedEntry(i - 1) = AscB(Mid(vResult, i, 1))
                        ' For door 3, byte 3 is its forced-entry output and byte 11 its held-open
                        ' output.
                        DoorHeldOpenOutput(i - 1) = AscB(Mid(vResult, i + 8, 1))

                    Next

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")

                End If

                vResult = Nothing
                Item = Nothing
                Value = Nothing
                ' DoorCounter goes back to 1 before the door update. There it is a character
                ' position in the timer strings, not a door number.
                DoorCounter = 1

                ' Door fields that were not read are left Nothing and join the SQL as empty
                ' values.
                For i As Integer = 1 To NumDoors

                    ' The name is the only value sent as a parameter. All other values are placed
                    ' into the text as quoted literals. For door 2, DoorCounter is 4, so
                    ' Mid(RelayUnlockTime, 4, 3) on "05,10,03" gives "10,", and the comma is
                    ' dropped to write '10'. The last door's slice has no comma to drop.
                    SQL = "UPDATE Door " & _
                          "Set Name = COALESCE(NULLIF(@Name, ''), Name), " & _
                          "RelayUnlockTime = '" & Mid(RelayUnlockTime, DoorCounter, 3).Replace(",", "") & "', " & _
                          "DoorHeldOpenTime = '" & DoorHeldOpenTime(i - 1) & "', " & _
                          "OperationMode = '" & OperationMode(i - 1) & "', " & _
                          "AccessibilityDoorHeldOpenTime = '" & Mid(Door_AccessibilityDoorExtendedDoorHeldOpenTime, DoorCounter, 3).Replace(",", "") & "', " & _
                          "AccessibilityRelayUnlockTime = '" & Mid(Door_AccessibilityDoorExtendedEntryTime, DoorCounter, 3).Replace(",", "") & "', "

                    ' If the output read failed, the slot is Nothing, which does not equal "0".
                    ' The subquery branch is then taken with an empty number.
                    If ForcedEntry(i - 1) = "0" Then
                        SQL = SQL & "ForcedEntryOutput_ID = NULL, "
                    Else
                        ' The output is matched by Number on this panel. If no auxiliary output
                        ' has that number, the subquery gives NULL.
                        SQL = SQL & "ForcedEntryOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & ForcedEntry(i - 1) & "'), "
                    End If

                    ' The held-open output follows the same rule as the forced-entry output: only
                    ' the text "0" produces NULL.
                    If DoorHeldOpenOutput(i - 1) = "0" Then
                        SQL = SQL & "DoorHeldOpenOutput_ID = NULL "
                    Else
                        SQL = SQL & "DoorHeldOpenOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorHeldOpenOutput(i - 1) & "') "
                    End If

                    ' The door is chosen by panel and door number i. If no door with that number
                    ' exists on the panel, the statement changes no row.
                    SQL = SQL & _
                          "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "' "

                    ' Each door gets its own new connection, opened and closed around this one
                    ' statement.
                    Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                        ' If() turns a Nothing slot, left by a failed or blank name read, into "".
                        ' The NULLIF in the statement then keeps the stored name.
                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DAL.DbDataType.NVarChar, 50, If(DoorNames(i - 1), "").TrimEnd()))
                        SQLCommand.Connection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Connection.Close()
                    End Using

                    ' This advances to the next door's three characters ("nn,") in the timer
                    ' strings.
                    DoorCounter = DoorCounter + 3

                Next


                DoorCounter = 1
                ' The reset DoorCounter plays no part in the dual custody step, which indexes
                ' bytes by i and DualCustodyDelay.
                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Door Dual Custody")

                ' The 80-byte dual custody block, one byte per door unless noted: bytes 1-8
                ' timeout, 9-16 on mode, 17-24 time zone number, 25-32 off mode, 33-48 on-group
                ' pair 1/2, 49-64 on-group pair 3/4, 65-80 off-group pair 1/2. Each pair uses two
                ' bytes per door.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H2DC0, 80, 0, vResult)

                ' DualCustodyDelay is declared outside the door loop, so it keeps growing from one
                ' door to the next.
                Dim DualCustodyDelay As Integer = -1

                If PollACU = True AndAlso vResult <> Nothing Then

                    ' These four values are declared outside the door loop but set again at the
                    ' start of each door, so nothing carries over from the previous door.
                    Dim Door_DualCustodyTimeZone_ID As String
                    Dim Door_DualCustodyTimeOut As String
                    Dim Door_DualCustodyOnMode As String
                    Dim Door_DualCustodyOffMode As String

                    ' Only NumDoors doors are processed, although the block holds data for eight.
                    For i As Integer = 1 To NumDoors

                        Using SQLConnection = DAL.Common.GetNewConnection()
                            ' Existing dual custody groups for the door are removed before any
                            ' insert, even when the door ends up with no groups, so repeated runs
                            ' do not duplicate rows.
                            Using SQLCommand = DAL.Common.GetNewCommand("DELETE FROM DualCustodyGroups WHERE Door_ID = (SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number)  ", SQLConnection)
                                ' The DELETE finds the door with a subquery on panel and number,
                                ' so no separate lookup of the door ID is needed.
                                SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                                SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DAL.DbDataType.Int, 4, i))
                                SQLConnection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLConnection.Close()
                            End Using
                        End Using


                        ' These defaults are written when no time zone is found.
                        Door_DualCustodyTimeOut = "5"
                        ' The default modes of "0" also mean no group pairs are read unless the
                        ' panel gives a nonzero mode.
                        Door_DualCustodyOnMode = "0"
                        Door_DualCustodyOffMode = "0"


                        ' The group values start as Nothing for each door and are filled only
                        ' inside the mode test below.
                        Dim Door_DualCustodyOnGroup1 As String = Nothing
                        Dim Door_DualCustodyOnGroup2 As String = Nothing
                        Dim Door_DualCustodyOnGroup3 As String = Nothing
                        Dim Door_DualCustodyOnGroup4 As String = Nothing
                        Dim Door_DualCustodyOffGroup1 As String = Nothing
                        Dim Door_DualCustodyOffGroup2 As String = Nothing

                        ' DualCustodyDelay starts at -1 and grows by 2 per door, giving 1, 3, 5
                        ' and so on. Door 1 therefore reads its group pairs at 33/34, 49/50 and
                        ' 65/66, and door 2 at 35/36, 51/52 and 67/68.
                        DualCustodyDelay = DualCustodyDelay + 2


                        ' The door starts with this fixed ID. The Select below may replace it, and
                        ' the later test compares against this exact text to tell whether a time
                        ' zone was found.
                        Door_DualCustodyTimeZone_ID = "846E966E-0000-0000-0000-0000846E966E"

                        ' A byte of 0 keeps the initial ID, 255 selects the second fixed ID, and
                        ' any other value is looked up as a site time zone number. If the lookup
                        ' finds no undeleted match, the initial ID stays.
                        Dim DualCustodyLowTimeZone As String = AscB(Mid(vResult, (i + 16), 1))

                        ' The byte is held as decimal text, so the cases compare strings. "0" and
                        ' "255" match directly, and any value from 1 to 254 is looked up.
                        Select Case DualCustodyLowTimeZone

                            ' This case is empty, so a zero byte keeps the initial fixed ID.
                            Case "0"

                            Case "255"
                                Door_DualCustodyTimeZone_ID = "846E966E-2400-2400-2400-2400846E966E"

                            Case Else

                                ' The time zone number is placed into the query as text. The Panel
                                ' join finds the panel's site, so only time zones linked to that
                                ' site can match.
                                Using SQLConnection = DAL.Common.GetNewConnection()
                                    Using SQLCommand = DAL.Common.GetNewCommand("SELECT [TimeZone].ID FROM [TimeZone] WITH (NOLOCK) INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " &
                                                                                    " INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID  WHERE Panel.ID = @Panel_ID AND [TimeZone].Deleted = 0 AND SiteTimeZones.TimeZoneNumber = '" & DualCustodyLowTimeZone & "' ", SQLConnection)
                                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        SQLConnection.Open()
                                        Using SQLReader = SQLCommand.ExecuteReader()
                                            ' Only the first matching row is read. If none match,
                                            ' the initial ID stays and the door falls back to the
                                            ' defaults.
                                            If SQLReader.HasRows Then
                                                SQLReader.Read()
                                                Door_DualCustodyTimeZone_ID = SQLReader.Item("ID").ToString
                                            End If
                                        End Using
                                        SQLConnection.Close()
                                    End Using
                                End Using

                        End Select

                        ' Timeout and modes come from the panel only when a time zone other than
                        ' the initial ID was found. Otherwise the door keeps timeout 5 and modes
                        ' 0, and no groups are inserted.
                        If Not Door_DualCustodyTimeZone_ID = "846E966E-0000-0000-0000-0000846E966E" Then

                            ' The timeout is byte i, the on mode byte i+8 and the off mode byte
                            ' i+24. For door 2 these are bytes 2, 10 and 26, and byte 18 held its
                            ' time zone number.
                            Door_DualCustodyTimeOut = AscB(Mid(vResult, i, 1))
                            Door_DualCustodyOnMode = AscB(Mid(vResult, (i + 8), 1))
                            Door_DualCustodyOffMode = AscB(Mid(vResult, (i + 24), 1))


                            ' With both modes zero, no group bytes are read and no groups are
                            ' inserted, even though the door has a time zone and a timeout from
                            ' the panel.
                            If Not Door_DualCustodyOnMode = "0" Or Not Door_DualCustodyOffMode = "0" Then


                                ' For door 3, DualCustodyDelay is 5, so the on-group 1/2 pair
                                ' comes from bytes 37 and 38.
                                Door_DualCustodyOnGroup1 = AscB(Mid(vResult, (32 + DualCustodyDelay), 1))
                                Door_DualCustodyOnGroup2 = AscB(Mid(vResult, (33 + DualCustodyDelay), 1))

                                ' A pair is written only when both bytes are nonzero. Equal bytes
                                ' give one row and different bytes give two. Type is '2' for
                                ' on-groups 1/2, '1' for on-groups 3/4 and '0' for off-groups.
                                ' Each group is matched by Number within the panel's site.
                                If Door_DualCustodyOnGroup1 <> "0" And Door_DualCustodyOnGroup2 <> "0" Then

                                    ' When both bytes name the same group, a single row is
                                    ' inserted so the group is not listed twice for the door.
                                    If Door_DualCustodyOnGroup1 = Door_DualCustodyOnGroup2 Then

                                        ' Door_ID and Group_ID are subqueries inside VALUES. The
                                        ' group is matched by Number among the groups linked to
                                        ' the panel's site, and when no group has that number, the
                                        ' subquery gives NULL for Group_ID.
                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOnGroup1 & "')",
                                                            "2")

                                        ' Each insert gets its own new connection, opened and
                                        ' closed around one statement.
                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                    Else

                                        ' Different group numbers give two rows of the same type,
                                        ' the first for group 1 and then the one for group 2.
                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOnGroup1 & "')",
                                                            "2")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOnGroup2 & "')",
                                                            "2")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                    End If
                                End If

                                ' The on-group 3/4 pair sits 16 bytes after the 1/2 pair. For door
                                ' 1 it is bytes 49 and 50.
                                Door_DualCustodyOnGroup3 = AscB(Mid(vResult, (48 + DualCustodyDelay), 1))
                                Door_DualCustodyOnGroup4 = AscB(Mid(vResult, (49 + DualCustodyDelay), 1))


                                ' The same both-nonzero rule applies as for the first pair, but
                                ' these rows get Type '1'.
                                If Door_DualCustodyOnGroup3 <> "0" And Door_DualCustodyOnGroup4 <> "0" Then

                                    If Door_DualCustodyOnGroup3 = Door_DualCustodyOnGroup4 Then

                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOnGroup3 & "')",
                                                            "1")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                    Else

                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOnGroup3 & "')",
                                                            "1")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOnGroup4 & "')",
                                                            "1")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                    End If

                                End If

                                ' The off-group pair sits 32 bytes after the on-group 1/2 pair.
                                ' For door 2 it is bytes 67 and 68.
                                Door_DualCustodyOffGroup1 = AscB(Mid(vResult, (64 + DualCustodyDelay), 1))
                                Door_DualCustodyOffGroup2 = AscB(Mid(vResult, (65 + DualCustodyDelay), 1))

                                ' These rows get Type '0'. The pair is read whenever either mode
                                ' is nonzero, so an off-group pair is stored even when only the on
                                ' mode is set.
                                If Door_DualCustodyOffGroup1 <> "0" And Door_DualCustodyOffGroup2 <> "0" Then

                                    If Door_DualCustodyOffGroup1 = Door_DualCustodyOffGroup2 Then

                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOffGroup1 & "')",
                                                            "0")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                    Else

                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOffGroup1 & "')",
                                                            "0")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using

                                        SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ",
                                                            "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & Door_DualCustodyOffGroup2 & "')",
                                                            "0")

                                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())

                                            SQLCommand.Connection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLCommand.Connection.Close()

                                        End Using


                                    End If

                                End If

                            End If

                        End If

                        ' This update runs for every door, including doors left on the defaults.
                        SQL = String.Format("UPDATE Door SET DualCustodyTimeZone_ID = '{0}', DualCustodyTimeOut = '{1}', DualCustodyOnMode = '{2}', DualCustodyOffMode = '{3}' WHERE Number = '" & i & "' AND Panel_ID = '" & Panel_ID.ToString & "' ",
                                            Door_DualCustodyTimeZone_ID,
                                            Door_DualCustodyTimeOut,
                                            Door_DualCustodyOnMode,
                                            Door_DualCustodyOffMode _
                                            )

                        ' This statement runs on its own new connection. For a door left on the
                        ' defaults it writes the initial fixed time zone ID, timeout 5 and both
                        ' modes 0.
                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                            SQLCommand.Connection.Open()
                            SQLCommand.ExecuteNonQuery()
                            SQLCommand.Connection.Close()
                        End Using

                    Next

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Door Dual Custody")

                Else

                    ' When the block read fails, no door has its dual custody groups deleted or
                    ' its settings changed. A successful read with zero bytes, by contrast, clears
                    ' them.
                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Door Dual Custody")

                End If


                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Anti-Pass Back")

                ' The three strings are separate result buffers, so all three reads can be made
                ' before any of them is decoded.
                Dim AntipassbackMode As String = "0"
                Dim AntipassbackTimedTime As String = Nothing
                Dim AntipassbackGroups As String = Nothing

                ' PollACU keeps only the result of the last read, so the check below reflects the
                ' groups read at 0x90B. The mode and time reads are not checked on their own.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H190, 2, 0, AntipassbackMode)
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H16E, 1, 0, AntipassbackTimedTime)
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H90B, 2, 0, AntipassbackGroups)


                If PollACU = True AndAlso AntipassbackTimedTime <> Nothing AndAlso AntipassbackTimedTime <> AntipassbackGroups Then

                    ' Only the first of the two mode bytes is decoded. Minutes are kept only for
                    ' the timed mode, and every other mode stores 0.
                    Select Case AscB(AntipassbackMode)

                        Case CByte("0") 'Antipassback Off

                            ' The Integer results are stored back into the String variables, so
                            ' the SQL below gets the text "0", "1", "2" or "3". A mode byte not
                            ' listed leaves both variables holding the raw characters from the
                            ' panel, and those go into the UPDATE unchanged.
                            AntipassbackMode = 0
                            AntipassbackTimedTime = 0

                        Case CByte("32") 'Antipassback Entry And Exit Reader Same Door

                            AntipassbackMode = 1
                            AntipassbackTimedTime = 0

                        Case CByte("128") 'Antipassback Entry And Exit Reader Anywhere

                            AntipassbackMode = 2
                            AntipassbackTimedTime = 0

                        Case CByte("64") 'Antipassback Entry And Exit Reader Anywhere + Timed

                            AntipassbackMode = 3
                            ' In the timed mode the single minutes byte is turned into its number,
                            ' so a byte of 30 is stored as '30'.
                            AntipassbackTimedTime = AscB(AntipassbackTimedTime)


                    End Select

                    ' The AntiPassback row is found through this panel's ACU row. If the panel has
                    ' no ACU row, or no AntiPassback_ID on it, nothing is updated.
                    SQL = "UPDATE AntiPassback SET AntiPassbackMode = '" & AntipassbackMode & "', AntiPassbackTimedMinutes = '" & AntipassbackTimedTime & "' " & _
                          "FROM Antipassback INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID WHERE ACU.Panel_ID = '" & Panel_ID.ToString & "' "

                    Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                        SQLCommand.Connection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Connection.Close()
                    End Using

                    ' Groups are replaced only when both group bytes are nonzero. Otherwise the
                    ' existing anti-passback groups are left as they are.
                    If Not AscB(Mid(AntipassbackGroups, 1, 1)) = "0" And Not AscB(Mid(AntipassbackGroups, 2, 1)) = "0" Then

                        ' The delete also goes through the ACU row and removes every group of this
                        ' panel's anti-passback record before the new ones are inserted.
                        Using SQLConnection = DAL.Common.GetNewConnection()
                            Using SQLCommand = DAL.Common.GetNewCommand("DELETE FROM AntiPassbackGroups FROM AntiPassbackGroups INNER JOIN AntiPassback ON AntiPassback.ID = AntiPassbackGroups.AntiPassback_ID " & _
                                                                        " INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID WHERE ACU.Panel_ID = @Panel_ID ", SQLConnection)
                                SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                                SQLConnection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLConnection.Close()
                            End Using
                        End Using

                        ' Two different group numbers insert two rows, and matching numbers insert
                        ' one.
                        If Not AscB(Mid(AntipassbackGroups, 1, 1)) = AscB(Mid(AntipassbackGroups, 2, 1)) Then

                            ' The anti-passback ID comes from the ACU row, and the group is
                            ' matched by Number among the groups linked to the panel's site. With
                            ' no match, Group_ID is NULL.
                            SQL = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) VALUES " & _
                                  "((SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " & _
                                  "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " & _
                                  "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(AntipassbackGroups, 1, 1)) & "') ) "

                            Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                SQLCommand.Connection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLCommand.Connection.Close()
                            End Using

                            ' The second group uses byte 2 with the same lookup.
                            SQL = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) VALUES " & _
                                  "((SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " & _
                                  "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " & _
                                  "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(AntipassbackGroups, 2, 1)) & "') ) "

                            Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                SQLCommand.Connection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLCommand.Connection.Close()
                            End Using

                        Else

                            ' When the bytes are equal, only byte 1 is inserted, so the group
                            ' appears once.
                            SQL = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) VALUES " & _
                                  "((SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " & _
                                  "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                  "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(AntipassbackGroups, 1, 1)) & "') ) "

                            Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                SQLCommand.Connection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLCommand.Connection.Close()
                            End Using

                        End If

                    End If

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Anti-Pass Back")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Anti-Pass Back")

                End If

                ' Wireless types have no inputs or auxiliary outputs, so their name and assignment
                ' steps are skipped.
                Select Case Panel_Type

                    ' This case is empty, so the wireless types go straight on to the buffer
                    ' reset.
                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN

                    Case Else

                        ' Input Names (15 bytes) 0xA78 - 0xBFF, Inputs is 15 Bytes each

                        Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Input Names")

                        ' Each input takes fifteen bytes, so CA8000 and CA4000 read 240 bytes,
                        ' CA200 reads 120 and CA100 reads 30.
                        PollACU = Status.PollEpromStatus(SerialNumber, Item, &HA78, NumInputs * 15, 0, vResult)

                        If PollACU = True AndAlso vResult <> Nothing Then

                            ' DoorCounter is still 1 from the reset before the dual custody step,
                            ' since neither that step nor anti-passback changes it. Here it serves
                            ' as the input number.
                            For i As Integer = 1 To Len(vResult) Step 15
                                Value = Mid(vResult, i, 15).Replace(vbCr, "")
                                Value = Value.Replace(Chr(0), "")
                                ' A blank chunk is skipped and the stored input name stays, but
                                ' DoorCounter still advances so later names keep their numbers.
                                If Value.Trim() <> "" Then
                                    Using SQLConnection = DAL.Common.GetNewConnection()
                                        Using SQLCommand = DAL.Common.GetNewCommand("UPDATE Input Set Name = @Name WHERE Panel_ID = @Panel_ID AND Number = @Number ", SQLConnection)
                                            SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                                            SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DAL.DbDataType.NVarChar, 50, Value.TrimEnd()))
                                            SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DAL.DbDataType.Int, 4, DoorCounter))
                                            SQLConnection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLConnection.Close()
                                        End Using
                                    End Using
                                End If
                                DoorCounter += 1
                            Next

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Input Names")

                        Else

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Input Names")

                        End If

                End Select


                vResult = Nothing
                Item = Nothing
                Value = Nothing
                DoorCounter = 1

                Select Case Panel_Type

                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN

                    Case Else

                        'Auxilliary Output Names (15 bytes) 0xB70 - 0xC4F, AuxOutputs is 15 Bytes each

                        Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Auxiliary Output Names")

                        ' At most 8 output names are read even on panels with 16 outputs. For
                        ' example, CA8000 reads 120 bytes, and outputs 9-16 keep their current
                        ' names.
                        Dim MaxAuxOutputs As Integer = 0

                        If NumAuxOutputs > 8 Then
                            MaxAuxOutputs = 8
                        Else
                            ' CA200, with 4 outputs, reads all 4 names (60 bytes). CA100 reads one
                            ' name of 15 bytes.
                            MaxAuxOutputs = NumAuxOutputs
                        End If


                        PollACU = Status.PollEpromStatus(SerialNumber, Item, &HB70, MaxAuxOutputs * 15, 0, vResult)

                        If PollACU = True AndAlso vResult <> Nothing Then

                            ' The same chunking and blank-skip rule applies as for input names,
                            ' with DoorCounter serving as the output number.
                            For i As Integer = 1 To Len(vResult) Step 15
                                Value = Mid(vResult, i, 15).Replace(vbCr, "")
                                Value = Value.Replace(Chr(0), "")
                                If Value.Trim() <> "" Then
                                    Using SQLConnection = DAL.Common.GetNewConnection()
                                        Using SQLCommand = DAL.Common.GetNewCommand("UPDATE AuxiliaryOutput Set Name = @Name WHERE Panel_ID = @Panel_ID AND Number = @Number ", SQLConnection)
                                            SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                                            SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DAL.DbDataType.NVarChar, 50, Value.TrimEnd()))
                                            SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DAL.DbDataType.Int, 4, DoorCounter))
                                            SQLConnection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLConnection.Close()
                                        End Using
                                    End Using
                                End If
                                DoorCounter += 1
                            Next

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Auxiliary Output Names")

                        Else

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Auxiliary Output Names")

                        End If

                End Select

                vResult = Nothing
                Item = Nothing
                Value = Nothing
                DoorCounter = 1

                Select Case Panel_Type

                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN

                    Case Else

                        Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")

                        ' There is one byte per input, holding the number of its assigned
                        ' auxiliary output. "00" clears the assignment.
                        PollACU = Status.PollEpromStatus(SerialNumber, Item, &H480, 16, 0, vResult)

                        If PollACU = True AndAlso vResult <> Nothing Then

                            For i As Integer = 1 To Len(vResult)

                                ' Each byte becomes two digits, so 16 bytes give a string like
                                ' "03,00,...", 47 characters long, which the loop below walks
                                ' three characters at a time.
                                Value = Value & ZPad(AscB(Mid(vResult, i, 1)), 2) & IIf(i = Len(vResult), "", ",")

                            Next

                            If Value <> Chr(32) Or Value <> "" Then

                                ' Each step of 3 covers one input's two digits and its comma. The
                                ' last entry has no comma.
                                For i As Integer = 1 To Len(Value) Step 3

                                    Dim PanelNumber As String
                                    ' Despite its name, PanelNumber is the auxiliary output
                                    ' number, for example "05" for output 5.
                                    PanelNumber = Mid(Value, i, 3).Replace(",", "")

                                    If PanelNumber <> "00" Then
                                        ' All 16 bytes are applied whatever NumInputs is, and each
                                        ' one updates the input with number DoorCounter on this
                                        ' panel. The output is looked up by number on the same
                                        ' panel, and a missing output gives NULL.
                                        SQL = "UPDATE Input Set AssignedOutput_ID = (Select ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & PanelNumber & "' ) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorCounter & "' "
                                    Else
                                        SQL = "UPDATE Input Set AssignedOutput_ID = NULL WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorCounter & "' "
                                    End If


                                    Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                        SQLCommand.Connection.Open()
                                        SQLCommand.ExecuteNonQuery()
                                        SQLCommand.Connection.Close()
                                    End Using

                                    DoorCounter = DoorCounter + 1

                                Next
                            End If

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")

                        Else

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")

                        End If

                End Select

                ' DoorCounter is not reset here. The reader step resets it before using it.
                vResult = Nothing
                Item = Nothing
                Value = Nothing

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Reader RTE ")

                ' If the RTE read fails, every reader gets RTE '0' from this default.
                Dim Readers_RTE As String = New String("0", 8)

                ' The RTE flags fit in one byte at 0x9F1, one character of the converted string
                ' per reader.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H9F1, 1, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    ' AscB applied to the whole result uses only its first character.
                    RTEDec = AscB(vResult)

                    ' The converted string replaces the "00000000" default, and each reader below
                    ' takes one character from it.
                    Readers_RTE = calcdec2bin(RTEDec)

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Reader RTE ")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Reader RTE ")

                End If

                vResult = Nothing
                Item = Nothing
                Value = Nothing
                ' DoorCounter goes back to 1 because it numbers the readers below.
                DoorCounter = 1

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")

                ' Each reader byte packs flags and a door: 128 is anti-passback, 64 is direction,
                ' and the rest is the door number. For example 194 = 128+64+2 sets both flags on
                ' door 2. The tests are strictly greater than, so a byte of exactly 128 or 64
                ' keeps the flag off.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H3A1, 8, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    ' Each byte takes three digits plus a comma, so 8 readers give 31 characters,
                    ' which the loop below reads four at a time.
                    For i As Integer = 1 To Len(vResult)

                        Value = Value & ZPad(AscB(Mid(vResult, i, 1)), 3) & IIf(i = Len(vResult), "", ",")

                    Next


                    ' Eight readers are always updated from the 8 bytes, whatever NumReaders is.
                    For i As Integer = 1 To Len(Value) Step 4

                        ' CInt turns the three digits into the full byte value, for example "194"
                        ' into 194.
                        Dim ReadersDoor_ID As Integer = CInt(Mid(Value, i, 4).Replace(",", ""))
                        Dim ReaderAntipassback As Boolean = False
                        Dim ReaderDirection As Boolean = False

                        ' For example, with a byte of 66, 66 - 128 is negative, so anti-passback
                        ' stays off. Then 66 - 64 is 2, so the direction flag is set and the
                        ' reader belongs to door 2.
                        If (ReadersDoor_ID - 128) > 0 Then
                            ReaderAntipassback = True
                            ReadersDoor_ID = ReadersDoor_ID - 128
                        End If

                        If (ReadersDoor_ID - 64) > 0 Then
                            ReaderDirection = True
                            ReadersDoor_ID = ReadersDoor_ID - 64
                        End If

                        ' Reader n takes character 9-n of Readers_RTE, so reader 1 reads the last
                        ' character and reader 8 the first. The direction flag is stored inverted:
                        ' a set bit writes Direction 0.
                        SQL = "UPDATE Reader" & _
                              " Set RTE = '" & Mid(Readers_RTE, 9 - DoorCounter, 1) & "', " & _
                              "Direction = '" & If(Not ReaderDirection, 1, 0) & "', " & _
                              "Antipassback =  '" & If(ReaderAntipassback, 1, 0) & "' " & _
                              "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorCounter & "' "

                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                            SQLCommand.Connection.Open()
                            SQLCommand.ExecuteNonQuery()
                            SQLCommand.Connection.Close()
                        End Using

                        ' The reader's DoorReaders row is pointed at the door with the decoded
                        ' number on this panel. If no such door exists, the subquery makes Door_ID
                        ' NULL.
                        SQL = "UPDATE DoorReaders" &
                              " Set Door_ID = (SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & ReadersDoor_ID & "' ) " &
                              "WHERE Reader_ID = (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorCounter & "') "

                        Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                            SQLCommand.Connection.Open()
                            SQLCommand.ExecuteNonQuery()
                            SQLCommand.Connection.Close()
                        End Using

                        DoorCounter = DoorCounter + 1

                    Next
                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")

                End If

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve First Person In Group Range")

                ' In VB, String.Empty and Nothing compare as equal, so this start behaves the same
                ' as the Nothing resets elsewhere.
                Item = String.Empty
                vResult = String.Empty

                ' Bytes 1-8 give each door's first group and bytes 9-16 its last. BETWEEN is
                ' inclusive, so 3 and 5 add groups 3, 4 and 5.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &H500, 16, 2, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    ' Only NumDoors doors are handled, each reading byte i for the start group and
                    ' byte i+8 for the end group.
                    For i As Integer = 1 To NumDoors

                        Dim DoorID As Guid = Guid.Empty

                        Using SQLConnection = DAL.Common.GetNewConnection()
                            ' TOP 1 takes a single door row for the number.
                            Using SQLCommand = DAL.Common.GetNewCommand("SELECT TOP 1 ID FROM Door WHERE Panel_ID = @Panel_ID AND Number = @Number", SQLConnection)
                                SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                                SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DAL.DbDataType.Int, 4, i))
                                SQLConnection.Open()
                                Using SQLReader = SQLCommand.ExecuteReader()
                                    If SQLReader.HasRows Then
                                        SQLReader.Read()
                                        DoorID = SQLReader("ID")
                                    End If
                                End Using
                                SQLConnection.Close()
                            End Using
                        End Using

                        ' A door that was not found is skipped entirely, so none of its groups are
                        ' removed or added.
                        If Not Guid.Equals(DoorID, Guid.Empty) Then

                            Using SQLConnection = DAL.Common.GetNewConnection()
                                ' The door's first-person-in groups are cleared whenever the door
                                ' exists. A zero start or end byte therefore leaves the door with
                                ' none.
                                Using SQLCommand = DAL.Common.GetNewCommand("DELETE FROM FirstPersonInGroups WHERE Door_ID = @Door_ID  ", SQLConnection)
                                    SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Door_ID", DAL.DbDataType.UniqueIdentifier, 16, DoorID))
                                    SQLConnection.Open()
                                    SQLCommand.ExecuteNonQuery()
                                    SQLConnection.Close()
                                End Using
                            End Using

                            ' For door 2, the range comes from bytes 2 and 10.
                            Dim StartGroup As Integer = AscB(Mid(vResult, i, 1))
                            Dim EndGroup As Integer = AscB(Mid(vResult, i + 8, 1))

                            If StartGroup > 0 AndAlso EndGroup > 0 Then

                                Using SQLConnection = DAL.Common.GetNewConnection()
                                    ' The groups are chosen in one INSERT ... SELECT among groups
                                    ' linked to the site of the door's panel. If the start is
                                    ' greater than the end, BETWEEN matches nothing, so a start of
                                    ' 5 and an end of 3 add no groups.
                                    Using SQLCommand = DAL.Common.GetNewCommand("INSERT INTO FirstPersonInGroups (Door_ID, Group_ID) " &
                                                                                "SELECT @Door_ID, [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                                                "INNER JOIN Door WITH (NOLOCK) ON Door.Panel_ID = Panel.ID " &
                                                                                "WHERE Door.ID = @Door_ID AND  [Group].Number BETWEEN @startGroup AND @endGroup", SQLConnection)
                                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Door_ID", DAL.DbDataType.UniqueIdentifier, 16, DoorID))
                                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@startGroup", DAL.DbDataType.Int, 4, StartGroup))
                                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@endGroup", DAL.DbDataType.Int, 4, EndGroup))
                                        SQLConnection.Open()
                                        SQLCommand.ExecuteNonQuery()
                                        SQLConnection.Close()
                                    End Using
                                End Using

                            End If

                        End If

                    Next

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve First Person In Group Range")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve First Person In Group Range")

                End If


                vResult = Nothing
                Item = Nothing
                Value = Nothing
                DoorCounter = 1

                ' IOCB settings are read only for panels with more than two doors.
                If NumDoors > 2 Then

                    ' The wireless types are left out here even though their 8 doors pass the
                    ' count test.
                    Select Case Panel_Type

                        Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN

                        Case Else

                            ' IOCB Timer Settings -0x1B00, 0001-0129

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve IOCB Timer")

                            ' &H80 is 128 bytes: 64 outputs followed by 64 inputs.
                            PollACU = Status.PollEpromStatus(SerialNumber, Item, &H1B00, &H80, 0, vResult)

                            If PollACU = True AndAlso vResult <> Nothing Then

                                ' One UPDATE runs per byte, 128 statements in all, each on its own
                                ' connection. The timer goes in as three-digit text such as '030'.
                                For i As Integer = 1 To Len(vResult)

                                    ' Bytes 1-64 are IOCB outputs (Type 0) and bytes 65-128 are
                                    ' IOCB inputs (Type 1). Byte 65 updates input 1.
                                    SQL = "UPDATE IOCB Set Timer = '" & ZPad(AscB(Mid(vResult, i, 1)), 3) & "' " &
                                          "WHERE Panel_ID =  '" & Panel_ID.ToString & "' AND Number = '" & If(i > 64, i - 64, i) & "' AND Type = '" & If(i > 64, 1, 0) & "' "

                                    Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                        SQLCommand.Connection.Open()
                                        SQLCommand.ExecuteNonQuery()
                                        SQLCommand.Connection.Close()
                                    End Using

                                Next

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve IOCB Timer")

                            Else

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve IOCB Timer")

                            End If

                            vResult = Nothing
                            Item = Nothing
                            Value = Nothing
                            DoorCounter = 1

                            '************************************************************************************************************
                            ' IOCB Rule - Output Number And Secondary Input

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")

                            ' SucessA is declared inside the IOCB branch, so the rule update below
                            ' sees only this branch's read.
                            Dim SucessA As Boolean = False
                            ' SucessA holds this result separately because PollACU is reused by
                            ' the next read. The rule update below needs both reads to succeed.
                            SucessA = Status.PollEpromStatus(SerialNumber, Item, &H2470, &H80, 0, vResult)

                            ' Bytes 1-64 give each rule's output number and bytes 65-128 its
                            ' secondary input number. The arrays have 65 slots, and index 64 is
                            ' never filled.
                            Dim outputNumber(64) As String
                            Dim secInputNumber(64) As String

                            ' This test checks only the read's result, not whether the text is
                            ' empty. An empty result simply leaves both arrays unfilled.
                            If SucessA Then

                                For i As Integer = 1 To Len(vResult)

                                    If i <= 64 Then
                                        ' Each number is stored as decimal text, such as "12", and
                                        ' later placed into the rule's output lookup.
                                        outputNumber(i - 1) = AscB(Mid(vResult, i, 1))
                                    Else
                                        ' Byte 65 fills slot 0, so rule 1's secondary input is
                                        ' byte 65 and rule 64's is byte 128.
                                        secInputNumber(i - 65) = AscB(Mid(vResult, i, 1))
                                    End If

                                Next
                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")

                            Else

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")

                            End If

                            vResult = Nothing
                            Item = Nothing
                            Value = Nothing
                            DoorCounter = 1

                            '************************************************************************************************************
                            ' IOCB Rule - Output Mode And Secondary Input Operator

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")

                            ' Bytes 1-64 give the rule modes and bytes 65-128 the secondary input
                            ' operators. The operator decoding reads secInputNumber, so the 0x2470
                            ' read must come first.
                            PollACU = Status.PollEpromStatus(SerialNumber, Item, &H2100, &H80, 0, vResult)

                            ' These arrays use the same 65-slot layout as the output arrays, and
                            ' rule i uses index i - 1.
                            Dim ruleMode(64) As String
                            Dim secInputRelationshop(64) As String

                            If PollACU = True AndAlso vResult <> Nothing Then

                                For i As Integer = 1 To Len(vResult)

                                    If i <= 64 Then

                                        ' Despite its name, HexValue holds the byte's three-digit
                                        ' decimal text here, such as "129", and the cases below
                                        ' match that text.
                                        HexValue = ZPad(AscB(Mid(vResult, i, 1)), 3)

                                        ' Raw modes 129, 130, 131 and 8 map to 8, 9, 10 and 11.
                                        ' Any other byte is stored as its three-digit value, e.g.
                                        ' "003".
                                        Select Case HexValue

                                            ' Because "008" maps to "11", a raw mode of 8 does not
                                            ' stay 8. Raw 129 is the byte that ends up stored as
                                            ' "8".
                                            Case "129"
                                                ruleMode(i - 1) = "8"

                                            Case "130"
                                                ruleMode(i - 1) = "9"

                                            Case "131"
                                                ruleMode(i - 1) = "10"

                                            Case "008"
                                                ruleMode(i - 1) = "11"

                                            Case Else
                                                ' Any other byte is padded the same way, so mode 3
                                                ' is stored as "003", while the mapped modes are
                                                ' stored without padding.
                                                ruleMode(i - 1) = ZPad(AscB(Mid(vResult, i, 1)), 3)
                                        End Select

                                    Else

                                        Select Case AscB(Mid(vResult, i, 1))

                                            Case 0

                                                ' The stored operator is the raw byte plus 1. The
                                                ' one exception is a zero byte on a rule without a
                                                ' secondary input, which stays 0.
                                                If secInputNumber(i - 65) <> "0" Then
                                                    ' For a rule with a secondary input, a zero byte
                                                    ' becomes 1 and a byte of 2 becomes 3.
                                                    ' secInputNumber was filled by the 0x2470 read
                                                    ' earlier in this branch.
                                                    secInputRelationshop(i - 65) = AscB(Mid(vResult, i, 1)) + 1
                                                Else
                                                    secInputRelationshop(i - 65) = 0
                                                End If

                                            Case Else
                                                ' Any nonzero operator byte gets 1 added, whether or
                                                ' not the rule has a secondary input.
                                                secInputRelationshop(i - 65) = AscB(Mid(vResult, i, 1)) + 1

                                        End Select

                                    End If

                                Next

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")

                            Else
                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")
                            End If

                            vResult = Nothing
                            Item = Nothing
                            Value = Nothing
                            DoorCounter = 1

                            ' Both reads must have succeeded. Otherwise no rule is touched and the
                            ' stored rules stay as they were.
                            If SucessA = True And PollACU = True Then

                                ' All 64 rules are updated, each matched through its own primary
                                ' input.
                                For i As Integer = 1 To 64

                                    ' Output_ID is found among the IOCB outputs (Type 0) on this
                                    ' panel with the number read for the rule. A number with no
                                    ' matching output gives NULL.
                                    SQL = "UPDATE IOCBRule Set " & _
                                          "InputOperator = '" & secInputRelationshop(i - 1) & "', " & _
                                          "Mode = '" & ruleMode(i - 1) & "', " & _
                                          "Output_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 0 AND Number = '" & outputNumber(i - 1) & "' AND Panel_ID = '" & Panel_ID.ToString & "' ), "

                                    ' The text is compared numerically with 0, so "0" takes the
                                    ' NULL branch.
                                    If secInputNumber(i - 1) <> 0 Then
                                        SQL = SQL & "SecondaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & secInputNumber(i - 1) & "' AND Panel_ID = '" & Panel_ID.ToString & "' ) "
                                    Else
                                        SQL = SQL & "SecondaryInput_ID = NULL "
                                    End If

                                    ' Rule i is found through its primary input, IOCB input number
                                    ' i, on this panel.
                                    SQL = SQL & "WHERE PrimaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & i & "' AND Panel_ID = '" & Panel_ID.ToString & "' )  AND Panel_ID = '" & Panel_ID.ToString & "' "

                                    Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                        SQLCommand.Connection.Open()
                                        SQLCommand.ExecuteNonQuery()
                                        SQLCommand.Connection.Close()
                                    End Using

                                Next

                            End If

                            vResult = Nothing
                            Item = Nothing
                            Value = Nothing
                            DoorCounter = 1

                    End Select

                End If


                ' Global I/O needs at least two doors, so CA100 and SDAC are left out.
                If NumDoors > 1 Then

                    Select Case Panel_Type

                        Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN

                        Case Else

                            'Global I/O Enable - 0x9C0

                            PollACU = Status.PollEpromStatus(SerialNumber, Item, &H9C0, 1, 0, vResult)

                            ' The enable byte is written without start or completion log entries,
                            ' and a failed read simply skips it.
                            If PollACU = True AndAlso vResult <> Nothing Then

                                Dim GlobalIODoorAlarmTripped As Boolean = False
                                Dim GlobalIODoorHeldOpen As Boolean = False

                                ' Bit 1 means held open and bit 2 means alarm tripped. Any value
                                ' other than 1-3 stores both as 0.
                                Select Case AscB(vResult)

                                    ' A value of 1 sets only the held-open flag, and 2 sets only
                                    ' alarm tripped.
                                    Case 1

                                        GlobalIODoorHeldOpen = True

                                    Case 2

                                        GlobalIODoorAlarmTripped = True

                                    Case 3

                                        GlobalIODoorHeldOpen = True
                                        GlobalIODoorAlarmTripped = True

                                End Select

                                ' Both flags are written as '1' or '0' to this panel's ACU row.
                                SQL = "UPDATE ACU " & _
                                      "Set GlobalIODoorHeldOpen = '" & If(GlobalIODoorHeldOpen, 1, 0) & "', " & _
                                      "GlobalIODoorAlarmTripped = '" & If(GlobalIODoorAlarmTripped, 1, 0) & "' " & _
                                      "WHERE Panel_ID = '" & Panel_ID.ToString & "' "

                                Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    SQLCommand.Connection.Open()
                                    SQLCommand.ExecuteNonQuery()
                                    SQLCommand.Connection.Close()
                                End Using

                            End If

                            vResult = Nothing
                            Item = Nothing
                            Value = Nothing
                            DoorCounter = 1

                            'Global I/O Rules

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Global I/O")

                            ' &H50 is 80 bytes, room for 16 rules of 5 bytes each.
                            PollACU = Status.PollEpromStatus(SerialNumber, Item, &H2B00, &H50, 0, vResult)

                            ' This test does not check for an empty result. An empty result still
                            ' deletes the stored rules and then inserts none.
                            If PollACU = True Then

                                ' IO rules are deleted only when the read succeeded. The rows are
                                ' then rebuilt from the panel, so rules not stored on the panel
                                ' are lost.
                                Using SQLConnection = DAL.Common.GetNewConnection()
                                    Using SQLCommand = DAL.Common.GetNewCommand("DELETE FROM IORule WHERE Panel_ID = @Panel_ID ", SQLConnection)
                                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        SQLConnection.Open()
                                        SQLCommand.ExecuteNonQuery()
                                        SQLConnection.Close()
                                    End Using
                                End Using

                                Dim InputPanelSerialNo As String
                                ' Despite its name, OutputPanelSerialNo holds the subquery that
                                ' finds the rule's output, not a serial number.
                                Dim OutputPanelSerialNo As String
                                Dim OutputPanel_ID As String
                                Dim Input_ID As String


                                ' Each rule takes 5 bytes: input code, output code, then three
                                ' bytes of the output panel's serial. The first rule whose input
                                ' or output byte is zero ends the list, so at most 16 rules are
                                ' read from the 80 bytes.
                                For i As Integer = 1 To Len(vResult) Step 5

                                    'If  - Then End -0x00 Inputx40 - 0x00 Output - 0x00 Output Number

                                    If AscB(Mid(vResult, i, 1)) = "0" Or AscB(Mid(vResult, i + 1, 1)) = "0" Then Exit For

                                    'If  - Then Input Number Is a Zone - -0xFF Inputx39 - 0xFF Output - 0x19 Output Number

                                    If (AscB(Mid(vResult, i, 1))) - 24 > 0 Then
                                        ' Input codes above 24 are IOCB inputs (code 30 is IOCB
                                        ' input 6). Codes 9-24 are panel inputs (code 12 is input
                                        ' 4). Codes up to 8 are doors (code 3 is door 3).
                                        Input_ID = "(SELECT ID FROM IOCB WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(vResult, i, 1)) - 24 & "' AND Type = '1') "
                                    ElseIf (AscB(Mid(vResult, i, 1))) - 8 > 0 Then
                                        ' Panel input numbers are the code minus 8, so codes 9 to
                                        ' 24 cover inputs 1 to 16.
                                        Input_ID = "(SELECT ID FROM Input WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(vResult, i, 1)) - 8 & "') "
                                    Else
                                        ' Codes 1 to 8 are used directly as door numbers on this
                                        ' panel.
                                        Input_ID = "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(vResult, i, 1)) & "') "
                                    End If


                                    ' The serial suffix is byte 3 taken as a raw character
                                    ' followed by bytes 4 and 5 as two hex digits each. For
                                    ' example 'A', 0x12, 0x3F give "A123F".
                                    InputPanelSerialNo = Mid(vResult, i + 2, 1) & ZPad(Hex(AscB(Mid(vResult, i + 3, 1))), 2) & ZPad(Hex(AscB(Mid(vResult, i + 4, 1))), 2)

                                    ' The panel lookup keeps this connection busy while its reader
                                    ' is open, so the insert for the rule needs a second
                                    ' connection.
                                    Using SQLConnection = DAL.Common.GetNewConnection()
                                        Using SQLCommand = DAL.Common.GetNewCommand("SELECT ID FROM Panel WITH (NOLOCK) WHERE SerialNumber LIKE @SerialNumber AND (Type = 0 OR type = 1) AND Deleted = 0 ", SQLConnection)
                                            ' The match is on the end of SerialNumber, restricted
                                            ' to undeleted panels of Type 0 or 1. The first row
                                            ' returned is used. When no panel matches, the rule is
                                            ' skipped without an insert.
                                            SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@SerialNumber", DAL.DbDataType.NVarChar, 50, "%" & InputPanelSerialNo))
                                            SQLConnection.Open()
                                            Using SQLReader = SQLCommand.ExecuteReader()
                                                If SQLReader.HasRows Then

                                                    OutputPanel_ID = Nothing

                                                    SQLReader.Read()
                                                    ' The matched panel's ID, as text, becomes both the
                                                    ' rule's OutputPanel_ID and the panel in which the
                                                    ' output is looked up.
                                                    OutputPanel_ID = SQLReader.Item("ID").ToString

                                                    ' Output codes above 8 are IOCB outputs on the
                                                    ' matched panel (code 10 is output 2). Lower codes
                                                    ' are auxiliary outputs numbered code+8 (code 3 is
                                                    ' output 11).
                                                    If AscB(Mid(vResult, i + 1, 1)) - 8 > 0 Then
                                                        OutputPanelSerialNo = "(SELECT ID FROM IOCB WITH (NOLOCK) WHERE Panel_ID = '" & OutputPanel_ID & "' AND Number = '" & AscB(Mid(vResult, i + 1, 1)) - 8 & "' AND Type = '0') "
                                                    Else
                                                        OutputPanelSerialNo = "(SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & OutputPanel_ID & "' AND Number = '" & AscB(Mid(vResult, i + 1, 1)) + 8 & "' )  "
                                                    End If

                                                    ' Each rule row gets a new GUID, SecurityLevel 0,
                                                    ' the current UTC time formatted as "yyyy-MM-dd
                                                    ' HH:mm:ss", and a fixed ID for LastUpdateBy. The
                                                    ' input and output go in as subqueries.
                                                    SQL = String.Format("INSERT INTO IORule (ID, Panel_ID, Input_ID, OutputPanel_ID, Output_ID, SecurityLevel ,LastUpdate, LastUpdateBy ) VALUES ('{0}', '{1}', {2}, '{3}', {4}, '{5}', '{6}', '{7}' ) ",
                                                                        Guid.NewGuid.ToString,
                                                                        Panel_ID,
                                                                        Input_ID,
                                                                        OutputPanel_ID,
                                                                        OutputPanelSerialNo,
                                                                        0,
                                                                        Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"),
                                                                        "afcba8ca-6327-4e6b-b7a5-dc04c7df884b" _
                                                                        )

                                                    ' A separate connection is used because the lookup's
                                                    ' reader is still open on the outer one. A
                                                    ' SqlConnection cannot run a second command while a
                                                    ' reader is open on it unless multiple active result
                                                    ' sets are enabled.
                                                    Using InsertCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                                        InsertCommand.Connection.Open()
                                                        InsertCommand.ExecuteNonQuery()
                                                        InsertCommand.Connection.Close()
                                                    End Using

                                                End If

                                            End Using
                                            SQLConnection.Close()
                                        End Using
                                    End Using

                                    DoorCounter = DoorCounter + 1

                                    Input_ID = Nothing
                                    OutputPanelSerialNo = Nothing
                                    InputPanelSerialNo = Nothing

                                Next

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Global I/O")

                            Else

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Global I/O")

                            End If

                            vResult = Nothing
                            Item = Nothing
                            Value = Nothing
                            DoorCounter = 1

                    End Select

                End If

                Select Case Panel_Type

                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN

                    Case Else
                        Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")

                        ' The bytes are the power failure, keypad duress and invalid credential
                        ' output numbers, then the power failure delay. A zero output is stored as
                        ' NULL.
                        PollACU = Status.PollEpromStatus(SerialNumber, Item, &H490, 4, 0, vResult)

                        ' The four bytes are decoded in order into a single UPDATE of this panel's
                        ' ACU row.
                        If PollACU = True AndAlso vResult <> Nothing Then

                            SQL = "UPDATE ACU Set "

                            ' An output byte of 0 is written as NULL. Any other value is matched
                            ' by Number among this panel's auxiliary outputs, and a missing output
                            ' also gives NULL.
                            If AscB(Mid(vResult, 1, 1)) = 0 Then
                                SQL = SQL & "PowerFailureOutput_ID =NULL, "
                            Else
                                SQL = SQL & "PowerFailureOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(vResult, 1, 1)) & "' ), "
                            End If

                            If AscB(Mid(vResult, 2, 1)) = 0 Then
                                SQL = SQL & "KeypadDuressOutput_ID = NULL, "
                            Else
                                SQL = SQL & "KeypadDuressOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(vResult, 2, 1)) & "' ), "
                            End If

                            If AscB(Mid(vResult, 3, 1)) = 0 Then
                                SQL = SQL & "InvalidCredentialOutput_ID = NULL, "
                            Else
                                SQL = SQL & "InvalidCredentialOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(vResult, 3, 1)) & "' ), "
                            End If

                            ' The delay is stored as the byte's plain number, so a byte of 10 is
                            ' written as '10'.
                            SQL = SQL & "PowerFailureDelay = '" & AscB(Mid(vResult, 4, 1)) & "' " & _
                                        "WHERE Panel_ID =  '" & Panel_ID.ToString & "' "

                            Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                SQLCommand.Connection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLCommand.Connection.Close()
                            End Using

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")

                        Else

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")

                        End If

                End Select

                vResult = Nothing
                Item = Nothing
                Value = Nothing
                DoorCounter = 1

                ' Like global I/O, DIP switches are read here only with at least two doors. The
                ' elevator path reads them without any count test.
                If NumDoors > 1 Then

                    Select Case Panel_Type

                        Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN


                        Case Else

                            Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve DIP Switch Settings")

                            ' Characters 1-6 of the first byte's binary string map straight to
                            ' panel flags. Characters 7 and 8 are inverted into the two-character
                            ' SupervisionMode, so "...10" gives "01".
                            PollACU = Status.PollEpromStatus(SerialNumber, Item, &HF6, 2, 0, vResult)

                            If PollACU = True AndAlso vResult <> Nothing Then

                                ' RTEDec is reused for both DIP bytes, and each byte is converted
                                ' on its own with calcdec2bin.
                                RTEDec = AscB(Mid(vResult, 1, 1))

                                Dim DIPBin1 As String = calcdec2bin(RTEDec)

                                RTEDec = AscB(Mid(vResult, 2, 1))

                                Dim DIPBin2 As String = calcdec2bin(RTEDec)

                                Dim Supervisionmode As String = Nothing

                                ' If DIPBin1 ends in "11", SupervisionMode is "00". If it ends in
                                ' "01", it is "10".
                                If Mid(DIPBin1, 7, 1) = "1" Then
                                    Supervisionmode = "0"
                                Else
                                    Supervisionmode = "1"
                                End If

                                If Mid(DIPBin1, 8, 1) = "1" Then
                                    Supervisionmode = Supervisionmode & "0"
                                Else
                                    Supervisionmode = Supervisionmode & "1"
                                End If

                                ' Six spaces are laid down first so that the Mid statement below
                                ' can overwrite one position at a time while the string keeps a
                                ' length of 6.
                                Dim ReaderJumpers As String = New String(" ", 6)

                                ' Characters 3-8 of the second byte are inverted into
                                ' ReaderJumpers. For example "00110100" gives "001011".
                                For i As Integer = 3 To 8
                                    If Mid(DIPBin2, i, 1) = "0" Then
                                        ' Character i of the byte's string goes to position i - 2,
                                        ' so character 3 fills position 1 and character 8 fills
                                        ' position 6.
                                        Mid(ReaderJumpers, i - 2, 1) = "1"
                                    Else
                                        Mid(ReaderJumpers, i - 2, 1) = "0"
                                    End If
                                Next

                                ' Each flag is written as a single character from the binary
                                ' string, '0' or '1', to the panel row.
                                SQL = "UPDATE Panel SET " &
                                      "IOCBComms = '" & Mid(DIPBin1, 1, 1) & "', " &
                                      "CardCountdown = '" & Mid(DIPBin1, 2, 1) & "', " &
                                      "LockdownLED = '" & Mid(DIPBin1, 3, 1) & "', " &
                                      "ReaderLED = '" & Mid(DIPBin1, 4, 1) & "', " &
                                      "ExtendedEntryRelay = '" & Mid(DIPBin1, 5, 1) & "', " &
                                      "CardLockoutSkip = '" & Mid(DIPBin1, 6, 1) & "', " &
                                      "SupervisionMode = '" & Supervisionmode & "', " &
                                      "ReaderJumpers = '" & ReaderJumpers & "' " &
                                      "WHERE ID =  '" & Panel_ID.ToString & "' "

                                Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    SQLCommand.Connection.Open()
                                    SQLCommand.ExecuteNonQuery()
                                    SQLCommand.Connection.Close()
                                End Using

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve DIP Switch Settings")

                            Else

                                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve DIP Switch Settings")

                            End If

                    End Select

                End If

                ' Schedule Assignments - 0xC10, Doors is 8 Bytes each, Reader is 7 Bytes each, Inputs is 6 Bytes each, Auxiliary Outputs is 6 Bytes each, Group is 6 Bytes each
                DRP3(Panel_ID, SerialNumber, NumReaders, Site_ID)
                ' DRP3 and DRFPI are not passed ScheduleID. Only the calls after the lookup below
                ' receive it.
                DRFPI(Panel_ID, Site_ID, SerialNumber)

                ' This ID is used only if the site row is missing. Otherwise it is replaced by the
                ' site's default time zone.
                Dim ScheduleID As New Guid("846E966E-0000-0000-0000-0000846E966E")

                ' The site's default time zone becomes ScheduleID, which every schedule assignment
                ' call and the group access call below receive.
                Using SQLConnection = DAL.Common.GetNewConnection()
                    Using SQLCommand = DAL.Common.GetNewCommand("SELECT DefaultTimeZone_ID FROM Site WITH (NOLOCK) WHERE ID = @Site_ID ", SQLConnection)
                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                        SQLConnection.Open()
                        Using SQLReader = SQLCommand.ExecuteReader()
                            If SQLReader.HasRows Then
                                SQLReader.Read()
                                ScheduleID = SQLReader.Item("DefaultTimeZone_ID")
                            End If
                        End Using
                    End Using
                End Using

                Select Case Panel_Type

                    Case Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN

                    Case Else

                        ' Inputs and outputs are skipped for wireless types because those types
                        ' have none.
                        DRScheduleAssignmentInputs(Panel_ID, Site_ID, SerialNumber, NumInputs, ScheduleID)
                        ' These two calls run before the door and reader assignments and receive
                        ' the input and output counts set in the first Select.
                        DRScheduleAssignmentAuxOutputs(Panel_ID, Site_ID, SerialNumber, NumAuxOutputs, ScheduleID)

                End Select


                ' Doors and readers are assigned for every door-path type, the wireless ones
                ' included.
                DRScheduleAssignmentDoors(Panel_ID, Site_ID, SerialNumber, NumDoors, ScheduleID)
                DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, NumReaders, ScheduleID)

                ' This uses the same door count and wireless test as the IOCB timers and rules, so
                ' IOCB schedules are restored only where IOCB settings are.
                If NumDoors > 2 AndAlso Panel_Type <> Enums.PanelType.CA8WLS AndAlso Panel_Type <> Enums.PanelType.CA150WLN Then
                    DRScheduleAssignmentIOCBs(Panel_ID, Site_ID, SerialNumber, ScheduleID)
                End If

                ' Group Access - 0x7D0, Doors is 8 Bytes each
                DRDoorGroupAccess(Panel_ID, Site_ID, SerialNumber, NumReaders, ScheduleID)

            ' Elevator panels restore only timers, floors, readers, group access and DIP switches.
            ' NumDoors stays 0 here.
            Case Else

                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve Floor Button Hold Timers")

                ' Floor Button Hold Timers
                If Status.PollEpromStatus(SerialNumber, Item, &H311, 2, 0, vResult) Then

                    ' Placeholder {1} is the first byte and goes to TelephoneSelectionTime. {2} is
                    ' the second byte and goes to FloorSelectionTime.
                    Dim CMD As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(String.Format("UPDATE ECU SET FloorSelectionTime = {2}, TelephoneSelectionTime = {1} WHERE Panel_ID = '{0}' ", Panel_ID, AscB(Mid(vResult, 1, 1)), AscB(Mid(vResult, 2, 1))), DAL.Common.GetNewConnection)
                    ' The two byte values go into the text as unquoted numbers, and the command is
                    ' opened and closed around this one statement.
                    CMD.Connection.Open()
                    CMD.ExecuteNonQuery()
                    CMD.Connection.Close()

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve Floor Button Hold Timers")
                Else
                    ' A failed read leaves both times as they are stored, and the elevator restore
                    ' goes on to the schedule lookup.
                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve Floor Button Hold Timers")

                End If

                ' Schedule Assignments - 0xC10, Doors is 8 Bytes each, Reader is 7 Bytes each, Inputs is 6 Bytes each, Auxiliary Outputs is 6 Bytes each, Floor is 6 Bytes each

                Dim ScheduleID As New Guid("846E966E-0000-0000-0000-0000846E966E")

                ' This is the same default time zone lookup as on the door path. It is repeated
                ' because each Case declares its own ScheduleID.
                Using SQLConnection = DAL.Common.GetNewConnection()
                    Using SQLCommand = DAL.Common.GetNewCommand("SELECT DefaultTimeZone_ID FROM Site WITH (NOLOCK) WHERE ID = @Site_ID ", SQLConnection)
                        SQLCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                        SQLConnection.Open()
                        Using SQLReader = SQLCommand.ExecuteReader()
                            If SQLReader.HasRows Then
                                SQLReader.Read()
                                ScheduleID = SQLReader.Item("DefaultTimeZone_ID")
                            End If
                        End Using
                    End Using
                End Using

                ' On this path floors take the place of doors, using NumFloors from the first
                ' Select.
                DRScheduleAssignmentFloors(Panel_ID, Site_ID, SerialNumber, NumFloors, ScheduleID)
                DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, NumReaders, ScheduleID)

                ' Elevator group access is given the floor count, where the door path's group
                ' access gets the reader count.
                DRElevatorGroupAccess(Panel_ID, Site_ID, SerialNumber, NumFloors, ScheduleID)

                ' The elevator path decodes DIP switches the same way as the door path but without
                ' a door count test. Any change to the decoding has to be made in both places.
                Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryStarted, "Disaster Recovery: Retrieve DIP Switch Settings")

                ' This is the same 2-byte read at 0xF6 as on the door path.
                PollACU = Status.PollEpromStatus(SerialNumber, Item, &HF6, 2, 0, vResult)

                If PollACU = True AndAlso vResult <> Nothing Then

                    RTEDec = AscB(Mid(vResult, 1, 1))

                    Dim DIPBin1 As String = calcdec2bin(RTEDec)

                    RTEDec = AscB(Mid(vResult, 2, 1))

                    Dim DIPBin2 As String = calcdec2bin(RTEDec)

                    Dim Supervisionmode As String = Nothing

                    If Mid(DIPBin1, 7, 1) = "1" Then
                        Supervisionmode = "0"
                    Else
                        Supervisionmode = "1"
                    End If

                    If Mid(DIPBin1, 8, 1) = "1" Then
                        Supervisionmode = Supervisionmode & "0"
                    Else
                        Supervisionmode = Supervisionmode & "1"
                    End If

                    Dim ReaderJumpers As String = New String(" ", 6)

                    For i As Integer = 3 To 8
                        If Mid(DIPBin2, i, 1) = "0" Then
                            Mid(ReaderJumpers, i - 2, 1) = "1"
                        Else
                            Mid(ReaderJumpers, i - 2, 1) = "0"
                        End If
                    Next

                    SQL = "UPDATE Panel SET " &
                          "IOCBComms = '" & Mid(DIPBin1, 1, 1) & "', " &
                          "CardCountdown = '" & Mid(DIPBin1, 2, 1) & "', " &
                          "LockdownLED = '" & Mid(DIPBin1, 3, 1) & "', " &
                          "ReaderLED = '" & Mid(DIPBin1, 4, 1) & "', " &
                          "ExtendedEntryRelay = '" & Mid(DIPBin1, 5, 1) & "', " &
                          "CardLockoutSkip = '" & Mid(DIPBin1, 6, 1) & "', " &
                          "SupervisionMode = '" & Supervisionmode & "', " &
                          "ReaderJumpers = '" & ReaderJumpers & "' " &
                          "WHERE ID =  '" & Panel_ID.ToString & "' "

                    Using SQLCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                        SQLCommand.Connection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Connection.Close()
                    End Using

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery: Retrieve DIP Switch Settings")

                Else

                    Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryFailed, "Disaster Recovery: Retrieve DIP Switch Settings")

                End If

        End Select

        ' This is logged on both the door and elevator paths, but not after the early returns for
        ' unsupported types.
        Commands.WriteSystemLog(Site_ID.ToString, MessageLogging.LogMsg.DisasterRecoveryCompleted, "Disaster Recovery Process Finished")

    End Sub

#End Region

End Class
