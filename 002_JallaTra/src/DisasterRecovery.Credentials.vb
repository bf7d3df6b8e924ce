' Rebuilds one site's credential records in the database from a panel's memory during disaster
' recovery. DRCredentials first reads the panel's ExtendedMemory flag to set how many pages to
' scan, and fetches the reader jumper settings that choose how a credential number is formatted.
' It then reads 84-byte records page by page through PollEpromStatus until it meets a record whose
' first eight bytes are all &HFF or passes the last page. Each record is decoded into a GUID-style
' ID, a hex number, a PIN, flag bits, validity dates, a use count and group numbers. A credential
' found by ID or hex number is updated in place; otherwise a new person, credential and set of
' site links are inserted. Group numbers seen across all records are gathered, and those groups
' are set active for the site once the scan ends.
Imports System.Data.Common

Partial Class DisasterRecovery

    ''' <summary>
    ''' Panel_ID selects the panel flag and the jumper settings, Site_ID scopes every site row and
    ''' log entry, and SerialNumber is passed to PollEpromStatus for each record read.
    ''' </summary>
    Private Shared Sub DRCredentials(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String)

        ' Holds the current record's credential ID. It is reset for each record and may later be
        ' replaced by the ID found through the hex number, or by a new GUID.
        Dim holdCredId As String = Nothing
        ' Passed to PollEpromStatus on every read but never assigned in this method.
        Dim tID As String = Nothing
        ' Group number used as the temporary group, where 0 means none; it is reset at the start
        ' of each record's group handling.
        Dim errCode As Integer

        ' Collects distinct group numbers from every accepted record, so each group is activated
        ' once after the scan.
        Dim groupNumbers As New List(Of Integer)

        ' Last page scanned, inclusive. It stays at 121 when the panel row is missing or its flag
        ' is false, and becomes 238 when ExtendedMemory is true.
        Dim UnlockTime As Integer = 121
        Using Connection As DbConnection = DAL.Common.GetNewConnection(), Command As DbCommand = DAL.Common.GetNewCommand("SELECT ExtendedMemory FROM Panel WHERE ID = @Panel_ID ", Connection)
            Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
            Connection.Open()
            Using Reader As DbDataReader = Command.ExecuteReader
                If Reader.HasRows Then
                    Reader.Read()
                    If CBool(Reader("ExtendedMemory")) Then
                        UnlockTime = 238
                    End If
                End If
            End Using
            Connection.Close()
        End Using

        ' Read once and reused for every record to choose the credential type and number format
        ' when no stored credential matches.
        Dim readerJumperSettings As String = GetReaderJumperSettings(Panel_ID)

        ' Records are 84 bytes, starting at offset 512 of each page, so (32768 - 512) / 84 = 384
        ' records fit exactly and Location reaches 32768 precisely at a page's end.
        Dim page As Integer = 4
        Dim Location As Integer = 512

        ' Start entry; a matching entry with code 20 is written after the scan.
        WriteSystemLog(Site_ID.ToString(), 12, "Disaster Recovery: Retrieve Credentials")

        ' Every query for every record runs on this one open connection.
        Using Connection As DbConnection = DAL.Common.GetNewConnection

            Connection.Open()

            ' Location is wrapped back to 512 before the test is reached, so the loop ends on the
            ' page bound or on the all-FF record. With the default bound, pages 4 to 121 give 118
            ' pages of 384 records.
            While page <= UnlockTime And Location < 32768

                Dim getRow As String = Nothing

                ' When the read fails or returns an empty row, the record is skipped but Location
                ' still advances below, so one bad read does not stop the scan.
                If PollEpromStatus(SerialNumber, tID, Location, 84, page, getRow) Then
                    ' In Visual Basic, comparing a String with Nothing also treats an empty string
                    ' as Nothing, so an empty row is skipped too.
                    If getRow <> Nothing Then
                        ' Each Right("00" & Hex(...), 2) gives two uppercase digits per byte, e.g.
                        ' &H0A gives "0A". Eight &HFF bytes mark the end of the stored data and
                        ' stop the whole scan, not just the page.
                        If Right("00" & Hex(AscB(Mid(getRow, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 4, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 8, 1))), 2) = "FFFFFFFFFFFFFFFF" Then Exit While

                        Dim modeCredential As Boolean = False

                        Dim fCredNum As String = Nothing
                        Dim holdHEXCredId As String = Nothing
                        Dim credentialType As Integer = 0
                        Dim ReaderGroupNumbers As List(Of Integer)

                        ' Cleared so an ID from the previous record cannot carry over into this
                        ' one.
                        holdCredId = Nothing
                        ''creates the full credential ID for lookup
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 67, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 68, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 69, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 70, 1))), 2)

                        ' Dashes after 4, 6, 8 and 10 bytes give the 8-4-4-4-12 GUID text layout.
                        ' Bytes 67 to 82 are taken in record order without byte swapping, so the
                        ' text is compared directly with Credential.ID.
                        holdCredId = holdCredId & "-"

                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 71, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 72, 1))), 2)

                        holdCredId = holdCredId & "-"

                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 73, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 74, 1))), 2)

                        holdCredId = holdCredId & "-"

                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 75, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 76, 1))), 2)

                        holdCredId = holdCredId & "-"

                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 77, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 78, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 79, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 80, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 81, 1))), 2)
                        holdCredId = holdCredId & ZPad$(Hex(AscB(Mid(getRow, 82, 1))), 2)

                        ' Bytes 10 and 11 form a big-endian 16-bit PIN, e.g. &H04 and &HD2 give
                        ' "04D2", which is 1234. A result of 0 means no PIN is checked for
                        ' clashes.
                        Dim intPIN As Integer = CInt("&H" & Right("00" & Hex$(AscB(Mid(getRow, 10, 1))), 2) & Right("00" & Hex$(AscB(Mid(getRow, 11, 1))), 2))

                        ' Byte 18 is a flag byte: bit 4 sets noEscort, bit 8 LockdownAccess, bit
                        ' 32 Disable, and a clear bit 1 sets Deactivate.
                        Dim noEscort As Boolean = (AscB(Mid(getRow, 18, 1)) And 4UL) > 0
                        Dim LockdownAccess As Boolean = (AscB(Mid(getRow, 18, 1)) And 8UL) > 0
                        Dim Disable As Boolean = (AscB(Mid(getRow, 18, 1)) And 32UL) > 0
                        Dim Deactivate As Boolean = Not (AscB(Mid(getRow, 18, 1)) And 1UL) > 0
                        ' When bit 16 of byte 18 is set, nothing else in the record is processed,
                        ' and its groups are not collected for activation.
                        If ((AscB(Mid(getRow, 18, 1)) And 16UL) <= 0) Then

                            ' Byte 19 is held as decimal text, e.g. "5", because it is placed
                            ' straight into SQL text. A value of "0" is treated as no use limit.
                            Dim UsesLeft As String = AscB(Mid(getRow, 19, 1))
                            Dim dtValidFrom As DateTime
                            ' The default DateTime compares equal to Nothing, which later writes
                            ' NULL when no dates are decoded.
                            dtValidFrom = New DateTime
                            Dim dtValidTo As DateTime
                            dtValidTo = New DateTime
                            Dim isTemporary As Boolean = False

                            ' Dates are decoded only when the low nibble of byte 12, used as the
                            ' start month, is nonzero; that also makes the credential temporary.
                            If HexToDecimal(Right(Hex(AscB(Mid(getRow, 12, 1))), 1)) <> 0 Then
                                isTemporary = True
                                Dim itmpMonth As Integer = CInt(HexToDecimal(Mid(Hex(AscB(Mid(getRow, 12, 1))), 1, 1)))
                                Dim itmpYear As Integer = AscB(Mid(getRow, 13, 1))

                                ' A year byte above 99 carries an extra day bit. For example, byte
                                ' 12 = &H53 and year byte 138 give day 5 Xor 16 = 21, year offset
                                ' 138 Xor 128 = 10 and month 3.
                                If itmpYear > 99 Then
                                    itmpMonth = itmpMonth Xor &H10
                                    itmpYear = itmpYear Xor &H80
                                End If
                                itmpYear += 2000

                                ' Arguments are year, month from the low nibble, day, and hour
                                ' from the hex text of byte 14, so &H14 becomes "14" and is read
                                ' as hour 14. Minutes and seconds are zero.
                                dtValidFrom = New DateTime(itmpYear, HexToDecimal(Right(Hex(AscB(Mid(getRow, 12, 1))), 1)), itmpMonth, Hex(AscB(Mid(getRow, 14, 1))), 0, 0)

                                ' The end date uses the same layout in bytes 15, 16 and 17.
                                Dim itmpMonthTo As Integer = CInt(HexToDecimal(Mid(Hex(AscB(Mid(getRow, 15, 1))), 1, 1)))
                                Dim itmpYearTo As Integer = AscB(Mid(getRow, 16, 1))

                                If itmpYearTo > 99 Then
                                    itmpMonthTo = itmpMonthTo Xor &H10
                                    itmpYearTo = itmpYearTo Xor &H80
                                End If
                                itmpYearTo += 2000

                                dtValidTo = New DateTime(itmpYearTo, HexToDecimal(Right(Hex(AscB(Mid(getRow, 15, 1))), 1)), itmpMonthTo, Hex(AscB(Mid(getRow, 17, 1))), 0, 0)
                            End If

                            ' A nonzero use count alone is enough to mark the credential
                            ' temporary.
                            If isTemporary = False And UsesLeft <> "0" Then
                                isTemporary = True
                            End If

                            ReaderGroupNumbers = New List(Of Integer)

                            ' Byte 21 gives the number of group slots, capped at 40 because slot
                            ' bytes run from 27 to 66.
                            Dim groupCount As Integer = AscB(Mid(getRow, 21, 1))
                            If groupCount > 40 Then groupCount = 40
                            For groupSlot As Integer = 1 To groupCount
                                ' Slot n's low eight bits come from byte 26 + n. The ninth bit
                                ' comes from one bit of bytes 22 to 26, eight slots per byte.
                                Dim groupIndex As Integer = AscB(Mid(getRow, groupSlot + 26, 1))
                                Select Case groupSlot
                                    Case 1 To 8
                                        ' For example, slot 10 with byte 36 = 5 and bit 2 of byte
                                        ' 23 set gives 5 Xor 256 = 261.
                                        If (CInt(AscB(Mid(getRow, 22, 1))) And 2 ^ (groupSlot - 1)) > 0 Then
                                            groupIndex = groupIndex Xor &H100
                                        End If
                                    Case 9 To 16
                                        If (CInt(AscB(Mid(getRow, 23, 1))) And 2 ^ (groupSlot - 9)) > 0 Then
                                            groupIndex = groupIndex Xor &H100
                                        End If
                                    Case 17 To 24
                                        If (CInt(AscB(Mid(getRow, 24, 1))) And 2 ^ (groupSlot - 17)) > 0 Then
                                            groupIndex = groupIndex Xor &H100
                                        End If
                                    Case 25 To 32
                                        If (CInt(AscB(Mid(getRow, 25, 1))) And 2 ^ (groupSlot - 25)) > 0 Then
                                            groupIndex = groupIndex Xor &H100
                                        End If
                                    Case Else
                                        If (CInt(AscB(Mid(getRow, 26, 1))) And 2 ^ (groupSlot - 33)) > 0 Then
                                            groupIndex = groupIndex Xor &H100
                                        End If
                                End Select

                                ' Group number 0 is ignored, and duplicates are dropped both in
                                ' this record's list and in the site-wide list.
                                If groupIndex <> 0 Then
                                    If Not ReaderGroupNumbers.Contains(groupIndex) Then
                                        ReaderGroupNumbers.Add(groupIndex)
                                    End If
                                    If Not groupNumbers.Contains(groupIndex) Then
                                        groupNumbers.Add(groupIndex)
                                    End If
                                End If

                            Next

                            errCode = 0
                            ' Bit 128 of byte 20 makes the first decoded group the temporary
                            ' group. It has no effect when the record lists no groups.
                            If (CInt(AscB(Mid(getRow, 20, 1))) And 128UL) > 0 Then
                                If ReaderGroupNumbers.Count > 0 Then
                                    errCode = ReaderGroupNumbers(0)
                                    isTemporary = True
                                End If
                            End If

                            ' The first lookup matches the decoded GUID text against non-deleted
                            ' credentials.
                            Using selCmd As DbCommand = DAL.Common.GetNewCommand($"SELECT ID FROM Credential WITH (NOLOCK) WHERE ID = '{holdCredId}' AND Deleted = 0 ", Connection)
                                Using Reader As DbDataReader = selCmd.ExecuteReader

                                    If Reader.HasRows Then
                                        modeCredential = True
                                    End If

                                End Using
                            End Using

                            ' The fallback lookup uses the 8-byte hex number. The formatted number
                            ' and type computed here are used only if a new credential must be
                            ' inserted.
                            If Not modeCredential Then
                                Dim hexNumber As String = Nothing
                                ' Any of these four jumper values selects type 0.
                                If readerJumperSettings <> "000000" AndAlso readerJumperSettings <> "000001" AndAlso readerJumperSettings <> "001001" AndAlso readerJumperSettings <> "001000" Then
                                    If readerJumperSettings = "100001" Then
                                        credentialType = 1
                                        hexNumber = Right("00" & Hex(AscB(Mid(getRow, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 4, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 8, 1))), 2)
                                        If hexNumber IsNot Nothing Then
                                            hexNumber = hexNumber.PadLeft(16, "0"c)
                                            Dim number As ULong = CULng($"&H{hexNumber}")
                                            ' Type 1 shows bits 20 to 35 as four hex digits and
                                            ' the low 20 bits as seven decimal digits. For
                                            ' example, &H123400005 gives ".1234-0000005".
                                            fCredNum = $".{((number >> 20) And &HFFFF):X4}-{(number And &HFFFFF):D7}"
                                        End If
                                    ElseIf readerJumperSettings = "101011" Then
                                        credentialType = 5
                                        hexNumber = Right("00" & Hex(AscB(Mid(getRow, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 4, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 8, 1))), 2)
                                        hexNumber = hexNumber.PadLeft(16, "0"c)
                                        Dim number As ULong = CULng($"&H{hexNumber}")
                                        ' Type 5 shows bits 19 to 34 as five decimal digits and
                                        ' the low 19 bits as six decimal digits. For example, (123
                                        ' << 19) Or 42 gives ".00123-000042".
                                        fCredNum = $".{((number >> 19) And &HFFFF):D5}-{(number And &H7FFFF):D6}"
                                    Else
                                        credentialType = 3
                                        hexNumber = Right("00" & Hex(AscB(Mid(getRow, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 4, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 8, 1))), 2)
                                        If hexNumber IsNot Nothing Then
                                            ' Any other jumper value selects type 3, which stores
                                            ' the raw 16-digit hex text as the number.
                                            fCredNum = hexNumber
                                        End If

                                    End If
                                Else
                                    credentialType = 0
                                    hexNumber = Right("00" & Hex(AscB(Mid(getRow, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 4, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 8, 1))), 2)
                                    If hexNumber IsNot Nothing Then
                                        hexNumber = hexNumber.PadLeft(16, "0"c)
                                        Dim number As ULong = CULng($"&H{hexNumber}")
                                        ' Type 0 shows bits 16 to 23 as three digits and the low
                                        ' 16 bits as five digits. For example, &HA51234 gives
                                        ' ".165-04660".
                                        fCredNum = $".{((number >> 16) And &HFF):D3}-{(number And &HFFFF):D5}"
                                    End If
                                End If

                                ' Built from the same first eight bytes as the end check. It is
                                ' the lookup key and becomes HexNumber on a new credential.
                                holdHEXCredId = Right("00" & Hex(AscB(Mid(getRow, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 4, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(getRow, 8, 1))), 2)

                                If holdHEXCredId IsNot Nothing Then
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand($"SELECT ID FROM Credential WITH (NOLOCK) WHERE HexNumber = '{holdHEXCredId}' AND Deleted = 0 ", Connection)
                                        Using Reader As DbDataReader = cmd.ExecuteReader
                                            If Reader.HasRows Then
                                                Reader.Read()
                                                ' The stored ID replaces the decoded one, so every
                                                ' later update targets the row that was found.
                                                holdCredId = Reader("ID").ToString()
                                                modeCredential = True
                                            End If
                                        End Using
                                    End Using
                                End If
                            End If

                            Dim personid As Guid = Guid.Empty
                            If modeCredential Then
                                ' Only the first linked person is read.
                                Using selCmd As DbCommand = DAL.Common.GetNewCommand($"SELECT Person_ID FROM PersonCredentials WITH (NOLOCK) WHERE Credential_ID = '{holdCredId}'", Connection)
                                    Using Reader As DbDataReader = selCmd.ExecuteReader
                                        If Reader.HasRows Then
                                            Reader.Read()
                                            personid = CType(Reader("Person_ID"), Guid)
                                        End If
                                    End Using
                                End Using
                                If personid <> Guid.Empty Then
                                    ' The flag bits from byte 18 are copied onto the person row,
                                    ' and a site settings row is added for that person if none
                                    ' exists.
                                    DAL.Common.GetNewCommand($"UPDATE Person SET Accessibility = {If(Disable, 1, 0)}, IsActive = {If(LockdownAccess, 1, 0)} WHERE ID = '{personid}' ", Connection).ExecuteNonQuery()

                                    DAL.Common.GetNewCommand($"IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '{personid}' AND Site_ID = '{Site_ID}' ) BEGIN INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) VALUES ('{personid}', '{Site_ID}') END ", Connection).ExecuteNonQuery()

                                End If
                                If intPIN <> 0 Then
                                    ' The PIN is dropped to 0 if another non-deleted credential at
                                    ' this site already uses it. The credential itself is excluded
                                    ' so it does not clash with its own PIN.
                                    Using selCmd As DbCommand = DAL.Common.GetNewCommand($"SELECT Credential.PIN FROM Credential WITH (NOLOCK) INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID WHERE Credential.PIN = '{intPIN}' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '{Site_ID}' AND Credential.ID <> '{holdCredId}' ", Connection)
                                        Using Reader As DbDataReader = selCmd.ExecuteReader
                                            If Reader.HasRows Then intPIN = 0
                                        End Using
                                    End Using
                                End If

                                ' Writes the PIN after the clash check together with the flag
                                ' bits.
                                DAL.Common.GetNewCommand($"UPDATE Credential SET PIN = {intPIN}, IsActive = {If(noEscort, 1, 0)}, HasLockdownAccess = {If(Deactivate, 1, 0)} WHERE ID = '{holdCredId}' ", Connection).ExecuteNonQuery()

                                ' A temporary credential with a use count of 0 writes LimitedUses
                                ' as NULL when the stored OriginalLimitedUses is NULL; otherwise
                                ' "0" is written.
                                If UsesLeft = "0" And isTemporary Then ' grab originallimiteduse
                                    Using selCmd As DbCommand = DAL.Common.GetNewCommand($"SELECT OriginalLimitedUses FROM CredentialSettingsBySite WITH (NOLOCK) WHERE Credential_ID = '{holdCredId}' AND Site_ID = '{Site_ID}' AND Deleted = 0 ", Connection)
                                        Using Reader As DbDataReader = selCmd.ExecuteReader
                                            If Reader.HasRows Then
                                                Reader.Read()
                                                If IsDBNull(Reader("OriginalLimitedUses")) Then UsesLeft = "NULL"

                                            End If
                                        End Using
                                    End Using
                                End If

                                ' The site's group links are deleted and inserted again so they
                                ' match the record exactly. A group number with no matching site
                                ' group yields NULL from the subquery.
                                DAL.Common.GetNewCommand($"DELETE FROM CredentialSiteGroups WHERE Credential_ID = '{holdCredId}' AND Site_ID = '{Site_ID}' ", Connection).ExecuteNonQuery()
                                For Each firey As Integer In ReaderGroupNumbers
                                    DAL.Common.GetNewCommand($"INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES ('{holdCredId}', '{Site_ID}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {firey} AND SiteGroups.Site_ID = '{Site_ID}'))", Connection).ExecuteNonQuery()
                                Next
                                ' Dates still at their default become NULL, and the temporary
                                ' group is resolved from its number at this site.
                                DAL.Common.GetNewCommand($"UPDATE CredentialSettingsBySite SET IsTemporary = {If(isTemporary, 1, 0)}, LimitedUses = {UsesLeft}, ValidFrom = {If(dtValidFrom = Nothing, "NULL", $"'{Format$(dtValidFrom, "yyyy-MM-dd HH:mm:ss")}'")}, ValidTo = {If(dtValidTo = Nothing, "NULL", $"'{Format$(dtValidTo, "yyyy-MM-dd HH:mm:ss")}'")}, TemporaryGroup_ID = {If(errCode = 0, "NULL", $"(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {errCode} AND SiteGroups.Site_ID = '{Site_ID}')")} WHERE Credential_ID = '{holdCredId}' AND Site_ID = '{Site_ID}' ", Connection).ExecuteNonQuery()
                            Else
                                ' create a new person and link them to the credential

                                Dim personFirstName As String = Mid(getRow, 83, 1)
                                ' The given name and surname are each a single character, taken
                                ' from bytes 83 and 84, and passed as parameters.
                                Dim personLastName As String = Mid(getRow, 84, 1)
                                ' The new person always gets a fresh ID, and the decoded
                                ' credential ID is not reused for any new row.
                                personid = Guid.NewGuid

                                ' PersonType_ID and LastUpdateBy take fixed GUID values, and
                                ' LastUpdate uses UTC time.
                                Using insertPerson As DbCommand = DAL.Common.GetNewCommand($"INSERT INTO Person (ID, GivenName, SurName, PersonType_ID, Accessibility, IsActive, LastUpdate, LastUpdateBy) VALUES ('{personid}', @GivenName, @SurName, '{New Guid("7E750688-7E00-EEEE-0000-007E7506887E")}', {If(Disable, 1, 0)}, {If(LockdownAccess, 1, 0)}, '{Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")}', '{New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")}') ", Connection)
                                    Dim givenNameParameter As DbParameter = insertPerson.CreateParameter()
                                    givenNameParameter.ParameterName = "@GivenName"
                                    givenNameParameter.Value = personFirstName
                                    insertPerson.Parameters.Add(givenNameParameter)
                                    Dim surNameParameter As DbParameter = insertPerson.CreateParameter()
                                    surNameParameter.ParameterName = "@SurName"
                                    surNameParameter.Value = personLastName
                                    insertPerson.Parameters.Add(surNameParameter)
                                    insertPerson.ExecuteNonQuery()
                                End Using

                                ' Gives the new person a settings row for this site before the
                                ' credential is linked.
                                DAL.Common.GetNewCommand($"IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '{personid}' AND Site_ID = '{Site_ID}' ) BEGIN INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) VALUES ('{personid}', '{Site_ID}') END ", Connection).ExecuteNonQuery()

                                If intPIN <> 0 Then
                                    ' Unlike the update path, no credential is excluded here
                                    ' because the new credential does not exist yet.
                                    Using selCmd As DbCommand = DAL.Common.GetNewCommand($"SELECT Credential.PIN FROM Credential WITH (NOLOCK) INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID WHERE Credential.PIN = '{intPIN}' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '{Site_ID}' ", Connection)
                                        Using Reader As DbDataReader = selCmd.ExecuteReader
                                            If Reader.HasRows Then intPIN = 0
                                        End Using
                                    End Using
                                End If

                                ' The new credential gets a fresh GUID, so bytes 67 to 82 of the
                                ' record are not carried into the database.
                                holdCredId = Guid.NewGuid.ToString

                                ' Number and Type come from the jumper-setting branch above, and
                                ' HexNumber keeps the raw eight-byte text for later lookups.
                                DAL.Common.GetNewCommand($"INSERT INTO Credential (ID, Number, PIN, Type, IsActive, HasLockdownAccess, LastUpdate, LastUpdateBy, HexNumber) VALUES ('{holdCredId}', '{fCredNum}', {intPIN}, {credentialType}, {If(noEscort, 1, 0)}, {If(Deactivate, 1, 0)}, '{Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")}', '{New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")}', '{holdHEXCredId}') ", Connection).ExecuteNonQuery()
                                ' Links the person and credential, and records the assignment with
                                ' a date only.
                                DAL.Common.GetNewCommand($"INSERT INTO PersonCredentials values ('{personid}', '{holdCredId}'); INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned) VALUES ('{personid}', '{holdCredId}', '{Format(Date.UtcNow, "yyyy-MM-dd")}')", Connection).ExecuteNonQuery()
                                ' A use count of "0" becomes NULL for both the current and
                                ' original limits, while any other count fills both.
                                DAL.Common.GetNewCommand($"INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary, LimitedUses, OriginalLimitedUses, ValidFrom, ValidTo, TemporaryGroup_ID) VALUES ('{holdCredId}', '{Site_ID}', {If(isTemporary, 1, 0)}, {If(UsesLeft = "0", "NULL", UsesLeft)}, {If(UsesLeft = "0", "NULL", UsesLeft)}, {If(dtValidFrom = Nothing, "NULL", $"'{Format$(dtValidFrom, "yyyy-MM-dd HH:mm:ss")}'")}, {If(dtValidTo = Nothing, "NULL", $"'{Format$(dtValidTo, "yyyy-MM-dd HH:mm:ss")}'")}, {If(errCode = 0, "NULL", $"(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {errCode} AND SiteGroups.Site_ID = '{Site_ID}')")}) ", Connection).ExecuteNonQuery()
                                For Each firey As Integer In ReaderGroupNumbers
                                    ' Adds one link per decoded group number, the same way as the
                                    ' update path.
                                    DAL.Common.GetNewCommand($"INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES ('{holdCredId}', '{Site_ID}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {firey} AND SiteGroups.Site_ID = '{Site_ID}'))", Connection).ExecuteNonQuery()
                                Next

                            End If
                        End If
                    End If
                End If

                ' Moves to the next record. At the page end, which is reached exactly after 384
                ' records, it starts the next page at offset 512.
                Location += 84
                If Location >= 32768 Then
                    Location = 512
                    page += 1
                End If
            End While

            ' End entry, matching the start entry written before the scan.
            WriteSystemLog(Site_ID.ToString(), 20, "Disaster Recovery: Retrieve Credentials")

            ' Activates each group seen in any accepted record, matched by number among this
            ' site's groups.
            For Each gnumb As Integer In groupNumbers
                DAL.Common.GetNewCommand($"UPDATE [Group] SET Active = 1 FROM [Group] INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {gnumb} AND SiteGroups.Site_ID = '{Site_ID}' ", Connection).ExecuteNonQuery()
            Next

            ' Closed after the activation updates, which still need the open connection.
            Connection.Close()

        End Using

    End Sub

End Class
