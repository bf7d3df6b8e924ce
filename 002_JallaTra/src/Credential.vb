' Builds the credential records an access panel receives and wraps them in framed transfer
' packets. CreateUpdateCardArray queries credentials for the panel's site, or the credentials to
' void, and turns each row into an 84-character record through one of two layouts, chosen by the
' connection's 17-byte mode. CreateUpdateCardPackage, CreateDelCardPackage and
' CreateDeleteAllCardPackage then copy records into a packet body, doubling every byte 16 and
' keeping a running length and checksum. MakeCardPackage wraps that body in a DLE STX / DLE ETX
' frame with length and checksum bytes. The packet routines share the caller's ByRef Index,
' length, checksum and datalen variables, and datalen is never reset here.
Imports System.Data.Common

Friend Class Credential

    ''' <summary>
    ''' Returns a List(Of String) typed as Object, with one record per usable row, in the database
    ''' order. If the outer query or connection fails, the exception is rethrown. If a single row
    ''' fails, it is logged and left out.
    ''' </summary>
    Public Shared Function CreateUpdateCardArray(ByVal panel As Panel, ByVal VoidCards As Boolean, ByRef CommsObj As Comms, Optional ByVal thisserverpackagecardid As String = Nothing) As Object
        Dim CountDownEnabled As Boolean = False
        ' The panel is polled once before the query. The per-card builders use the result to
        ' decide whether a used-up temporary card gets all its mode bits cleared.
        CountDownEnabled = Credential.CheckIfCardCountDownEnabled(panel.Serial, panel.Type)

        Dim thisarray As New List(Of String)
        Dim thispackagecardguid As Guid = Guid.Empty
        ' When the id is Nothing or not a GUID, TryParse leaves Guid.Empty, which selects the "all
        ' cards" form of both queries below.
        Guid.TryParse(thisserverpackagecardid, thispackagecardguid)

        Dim SelCom As String
        ' Void records need only the card number and type. One credential is voided when an id was
        ' given; otherwise every row flagged Deleted is selected, with no site filter.
        If VoidCards Then
            SelCom = "SELECT Credential.ID, Credential.HexNumber, Credential.Type FROM Credential WITH (NOLOCK) "
            If thispackagecardguid <> Guid.Empty Then
                SelCom += "WHERE Credential.ID = @Credential_ID "
            Else
                SelCom += "WHERE Credential.Deleted = 1 "
            End If
        Else
            ' Picks live credentials held by a person and configured for this panel's site. It
            ' keeps only those with no card format or a format of Type 1, and caps the row count
            ' at @Amount.
            SelCom = "SELECT TOP (@Amount) Credential.ID, Person.GivenName, Person.Surname, Person.IsActive AS PActive, " &
                    "CredentialSettingsBySite.ValidTo, CredentialSettingsBySite.ValidFrom, Credential.IsActive, " &
                    "Credential.HasLockdownAccess, Credential.HexNumber, Person.Accessibility, CredentialSettingsBySite.LimitedUses, " &
                    "Credential.Type, CredentialSettingsBySite.IsTemporary, CredentialSettingsBySite.TemporaryGroup_ID, " &
                    "CredentialSettingsBySite.CredentialNumber, [Credential].PIN FROM Credential WITH (NOLOCK) " &
                    "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                    "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                    "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                    "LEFT JOIN CardFormat WITH (NOLOCK) ON CardFormat.ID = Credential.CardFormat_ID " &
                    "WHERE CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 AND (CardFormat.Type = 1 OR Credential.CardFormat_ID IS NULL) "
            If thispackagecardguid <> Guid.Empty Then
                SelCom += "AND Credential.ID = @Credential_ID "
            End If
            ' Records are produced in Credential.Number order. The packet routines walk the list
            ' by index, so resumption through Index relies on this order staying the same between
            ' calls.
            SelCom += "ORDER BY Credential.Number "
        End If

        Dim m_Credentials As New DataTable
        Try
            Using Conn As DbConnection = DAL.Common.GetNewConnection(), Comm As DbCommand = DAL.Common.GetNewCommand(SelCom, Conn)
                Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, panel.Site_ID))
                Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DAL.DbDataType.UniqueIdentifier, 16, thispackagecardguid))
                ' The row cap is 90,000 for panels with extended memory and 45,000 otherwise. All
                ' three parameters are always added, even when the void query references only
                ' @Credential_ID.
                Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Amount", DAL.DbDataType.Int, 4, If(panel.ExtendedMemory, 90000, 45000)))
                Comm.Connection.Open()
                Using Reader As DbDataReader = Comm.ExecuteReader
                    m_Credentials.Load(Reader)
                End Using
            End Using

            ' Each row has its own Try, so a conversion error or a failed group lookup drops only
            ' that card. A builder returning Nothing, when HexNumber is null or the row is a code
            ' type, is also left out.
            For Each r As DataRow In m_Credentials.Rows
                Try
                    Dim completecardstr As String
                    ' The 17-byte layout carries a 17-byte card number; the other layout carries 8
                    ' bytes plus the holder's initials. Both produce 84 characters.
                    If CommsObj.In17ByteMode Then
                        completecardstr = Create17ByteCardFormatString(r, panel, VoidCards, CountDownEnabled)
                    Else
                        completecardstr = CreateCardFormatString(r, panel, VoidCards, CountDownEnabled)
                    End If

                    If Not completecardstr Is Nothing Then
                        thisarray.Add(completecardstr)
                    End If

                    ' A status-check package is assembled for the panel every 10,000 list entries.
                    ' Because 0 Mod 10000 is 0, this also happens while the list is still empty.
                    ' If sending it fails, everything gathered so far is discarded.
                    If thisarray.Count Mod 10000 = 0 Then
                        Dim tpkg As String = PackagesComm.GsAssembleDataPackage(If(CommsObj.IsDGA, Enums.OptCodes.DGA_CHECK_STATUS, Enums.OptCodes.CHECK_STATUS), panel.Serial, "")

                        Dim success As Boolean
                        Dim rcvcnt As Long
                        If SharedValues.usingnic Then
                            If Not SharedValues.Socket.Connected Then success = False
                        End If

                        If success Then
                            success = PackagesComm.Senddata(tpkg)
                            If Not success Then thisarray = New List(Of String)
                            PackagesComm.ReceiveDataPkg(tpkg, rcvcnt)
                        End If
                    End If
                Catch ex As Exception
                    ' With debugging on, the full exception goes to the error log. The system log
                    ' entry for the site is always written with severity 7.
                    If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
                    Commands.WriteSystemLog(panel.Site_ID.ToString(), 7, "Error gathering Credential Info " & Environment.NewLine & ex.ToString() & Environment.NewLine & ex.Message)
                End Try
            Next
        Catch ex As Exception
            Throw ex
        Finally
            ' Only the DataTable is disposed here; the returned list holds plain strings built
            ' from it.
            m_Credentials.Dispose()
        End Try

        Return thisarray
    End Function

    ''' <summary>
    ''' Lays out one 84-character record. In order: 17 card bytes, modes, limited uses, others and
    ''' the group count. Next come 3 PIN bytes, 3 credential-number bytes, a zero, 6 validity bytes
    ''' and 4 high-byte flag bytes. Then come the group low bytes with zero filler, and 16 GUID
    ''' bytes. When deleting, only the card bytes are kept before padding.
    ''' </summary>
    Private Shared Function Create17ByteCardFormatString(ByVal r As DataRow, ByVal panel As Panel, ByVal Deleteing As Boolean, ByVal CardCountDownEnabled As Boolean) As String
        Dim completecardstr As String = Nothing

        If Not IsDBNull(r("HexNumber")) Then
            Dim cnt As Integer
            ' Left-padding to 34 hex digits and reading pairs yields exactly 17 characters. For
            ' example, "1A2B" becomes 30 zeros then "1A2B", giving fifteen 0 bytes, then 0x1A and
            ' 0x2B.
            Dim tmpstr As String = r("HexNumber").PadLeft(34, "0")
            For cnt = 1 To tmpstr.Length Step 2
                completecardstr &= ChrW(Convert.ToInt32(Utils.HexToDecimal(Mid(tmpstr, cnt, 2))))
            Next

            ' Void records stop after the card number; the padding loop at the end fills the rest
            ' with zeros.
            If Not Deleteing Then
                Dim modes As Byte = 0
                Dim others As Byte = 0
                ' Active and IgnoreAPB are both set only when the person and the credential are
                ' active. A null in either column makes the And fail, and the row-level Catch
                ' drops the card.
                If (r("PActive") And r("IsActive")) Then
                    modes = modes Or CredentialModes.Active
                    modes = modes Or CredentialModes.IgnoreAPB
                End If
                If Not IsDBNull(r("Accessibility")) Then If r("Accessibility") Then modes = modes Or CredentialModes.Accessibility
                ' The lockdown bit is set when the credential lacks lockdown access, not when it
                ' has it.
                If Not IsDBNull(r("HasLockdownAccess")) Then If Not r("HasLockdownAccess") Then modes = modes Or CredentialModes.IgnoreLockdowm

                Dim hastempvales As Boolean = False
                Dim validfrom0, validfrom1, validfrom2 As Integer
                ' For temporary cards, the start date is packed into three bytes: day/month, year,
                ' and hour via Utils.HexToDec. For example, 23 March 2024 14:00 gives year 24, day
                ' 23 becomes 7 with the year raised to 152, and the day/month text is "73". The
                ' unused difcnt result does not affect the record.
                If Not IsDBNull(r("ValidFrom")) And r("IsTemporary") Then
                    Dim difcnt As Integer = DateDiff("d", r("ValidFrom"), Now) 'This difcnt thing was in the old version I dono why
                    Dim tmpvalfromdate As Date = CDate(r("ValidFrom"))
                    Dim tmpvalfromday As Integer = tmpvalfromdate.Day
                    Dim tmpvalfrommonth As Integer = tmpvalfromdate.Month
                    Dim tmpvalfromyear As Integer = tmpvalfromdate.Year
                    Dim tmpvalfromhour As Integer = tmpvalfromdate.Hour

                    ' The year is stored as an offset within its century: 2024 gives 24 and 1998
                    ' gives 98.
                    If tmpvalfromyear > 1999 Then
                        tmpvalfromyear = tmpvalfromyear - 2000
                    Else
                        tmpvalfromyear = tmpvalfromyear - 1900
                    End If

                    ' Days 16–31 do not fit the 4-bit day field. The bit worth 16 is moved into
                    ' the year byte's top bit (Or 128), and only the low four bits of the day
                    ' stay.
                    If tmpvalfromday > 15 Then
                        tmpvalfromday = tmpvalfromday And 15
                        tmpvalfromyear = tmpvalfromyear Or 128
                    End If
                    ' The day and month are each written as one hex digit, since the day is now at
                    ' most 15 and the month at most 12 ("C"). This puts the day in the high nibble
                    ' and the month in the low nibble of the parsed value.
                    Dim tmpdaystr As String = (Hex(tmpvalfromday) & Hex(tmpvalfrommonth))
                    validfrom0 = Convert.ToInt32(Utils.HexToDecimal(tmpdaystr))
                    validfrom1 = tmpvalfromyear
                    validfrom2 = Utils.HexToDec(tmpvalfromhour)
                    hastempvales = True
                Else
                    validfrom0 = 0 : validfrom1 = 0 : validfrom2 = 0
                    hastempvales = False
                End If

                Dim validto3, validto4, validto5 As Integer
                ' The end date uses the same packing as the start date. Because this block assigns
                ' hastempvales in both arms, ValidTo alone decides the test below.
                If Not IsDBNull(r("ValidTo")) And r("IsTemporary") Then
                    Dim difcnt As Integer = DateDiff("d", r("ValidTo"), Now)
                    Dim tmpvalfromdate As Date = CDate(r("ValidTo"))
                    Dim tmpvalfromday As Integer = tmpvalfromdate.Day
                    Dim tmpvalfrommonth As Integer = tmpvalfromdate.Month
                    Dim tmpvalfromyear As Integer = tmpvalfromdate.Year
                    Dim tmpvalfromhour As Integer = tmpvalfromdate.Hour

                    If tmpvalfromyear > 1999 Then
                        tmpvalfromyear = tmpvalfromyear - 2000
                    Else
                        tmpvalfromyear = tmpvalfromyear - 1900
                    End If

                    If tmpvalfromday > 15 Then
                        tmpvalfromday = tmpvalfromday And 15
                        tmpvalfromyear = tmpvalfromyear Or 128
                    End If
                    Dim tmpdaystr As String = (Hex(tmpvalfromday) & Hex(tmpvalfrommonth))
                    validto3 = Convert.ToInt32(Utils.HexToDecimal(tmpdaystr))
                    validto4 = tmpvalfromyear
                    validto5 = Utils.HexToDec(tmpvalfromhour)
                    hastempvales = True
                Else
                    validto3 = 0 : validto4 = 0 : validto5 = 0
                    hastempvales = False
                End If

                ' Temporary cards without a temporary group lose IgnoreAPB. They get mode bit 2
                ' only while their end date is still ahead of the panel's current time.
                If hastempvales = True Then

                    If IsDBNull(r("TemporaryGroup_ID")) AndAlso r("IsTemporary") Then
                        modes = modes And Not CredentialModes.IgnoreAPB
                        Dim tempdate As Date = Date.Now
                        ' The panel's current time is Now shifted by the difference between the
                        ' panel zone's clock and the local clock. FindSystemTimeZoneById throws
                        ' for an unknown id, and that drops the card through the row-level Catch.
                        If panel.TimeZone <> TimeZoneInfo.Local.Id Then
                            Dim ptz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(panel.TimeZone)
                            If Not ptz Is Nothing Then
                                Dim tmpnow As Date = TimeZoneInfo.ConvertTime(Now, ptz)
                                tempdate = tempdate.Add(tmpnow.Subtract(Now))
                            End If
                        End If
                        If r("ValidTo") > tempdate Then
                            modes = modes Or 2
                        End If
                    End If
                End If

                ' A temporary card with LimitedUses at 0 on a panel with countdown enabled has
                ' every mode bit cleared, including Active, so the panel holds it inactive.
                If Not IsDBNull(r("LimitedUses")) AndAlso r("IsTemporary") AndAlso r("LimitedUses") = 0 AndAlso CardCountDownEnabled Then
                    modes = 0
                End If

                completecardstr &= ChrW(modes)

                ' Only temporary cards carry their use count, in one character; all others send 0.
                If Not IsDBNull(r("LimitedUses")) And r("IsTemporary") Then
                    completecardstr += ChrW(r("LimitedUses"))
                Else
                    completecardstr += ChrW(0)
                End If

                Dim tmpgrp As Integer = 0
                ' The temporary group's number comes from a separate query per card. If no group
                ' row matches, tmpgrp stays 0 and no temporary group appears in the record.
                If Not IsDBNull(r("TemporaryGroup_ID")) And r("IsTemporary") Then

                    Using SQLConnection As DbConnection = DAL.Common.GetNewConnection()
                        Using Comm As DbCommand = DAL.Common.GetNewCommand("SELECT [Group].Number FROM [Group] WITH (NOLOCK) WHERE [Group].ID = @Group_ID ", SQLConnection)
                            Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Group_ID", DAL.DbDataType.UniqueIdentifier, 16, r("TemporaryGroup_ID")))

                            SQLConnection.Open()
                            Using Reader As DbDataReader = Comm.ExecuteReader

                                If Reader.HasRows Then
                                    Reader.Read()
                                    tmpgrp = Reader("Number")
                                    others = others Or CredentialOthers.IsTempGroup
                                    ' TempGroupFlag is set when today's date (local server date,
                                    ' not panel time) lies between ValidFrom and ValidTo
                                    ' inclusive. Both dates must be present for this test.
                                    If Not IsDBNull(r("ValidFrom")) Then
                                        If CDate(r("ValidFrom")).Date <= Now.Date Then
                                            If Not IsDBNull(r("ValidTo")) Then
                                                If CDate(r("ValidTo")).Date >= Now.Date Then
                                                    others = others Or CredentialOthers.TempGroupFlag 'only set when temp group is active (see below)
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' A temporary group with no dates at all is still flagged
                                    ' active while uses remain above zero.
                                    If IsDBNull(r("ValidFrom")) AndAlso IsDBNull(r("ValidTo")) AndAlso Not IsDBNull(r("LimitedUses")) AndAlso r("LimitedUses") > 0 Then
                                        others = others Or CredentialOthers.TempGroupFlag
                                    End If
                                End If
                            End Using
                            SQLConnection.Close()
                        End Using
                    End Using
                End If

                completecardstr &= ChrW(others)

                Dim tmptable As New DataTable
                ' The 17-byte layout has room for 30 group slots, so at most 30 memberships are
                ' read, lowest number first.
                Dim SelCom As String = "SELECT TOP 30 [Group].Number FROM [Group] WITH (NOLOCK) " &
                                "INNER JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Group_ID = [Group].ID WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID " &
                                "ORDER BY [Group].Number "
                Using Comm As DbCommand = DAL.Common.GetNewCommand(SelCom)
                    Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DAL.DbDataType.UniqueIdentifier, 16, r("ID")))
                    Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, panel.Site_ID))
                    DAL.Common.FillDataTable(Comm, tmptable)
                End Using

                ' The count byte is the number of membership rows. The temporary group, written
                ' first below, is not counted unless it is also a membership.
                completecardstr &= ChrW(tmptable.Rows.Count)

                ' The PIN is written as three bytes from its 6-digit hex form. For example, 1234
                ' is hex 4D2, which becomes "0004D2" and gives bytes 0x00, 0x04 and 0xD2. A PIN
                ' above 0xFFFFFF would give more digits, and only the first six are used.
                Dim tmppin As String = Hex(r("Pin")).PadLeft(6, "0")

                Dim pin1 As Long = Convert.ToInt64(Utils.HexToDecimal(Mid(tmppin, 1, 2)))
                Dim pin2 As Long = Convert.ToInt64(Utils.HexToDecimal(Mid(tmppin, 3, 2)))
                Dim pin3 As Long = Convert.ToInt64(Utils.HexToDecimal(Mid(tmppin, 5, 2)))

                completecardstr &= ChrW(pin1) & ChrW(pin2) & ChrW(pin3)

                ' The site credential number is split into three bytes in the same way as the PIN.
                Dim tmpstr2 As String = Hex(r("CredentialNumber")).PadLeft(6, "0")
                For cnt = 1 To tmpstr2.Length Step 2
                    completecardstr &= ChrW(Convert.ToInt32(Utils.HexToDecimal(Mid(tmpstr2, cnt, 2))))
                Next
                completecardstr &= ChrW(0)

                ' Validity bytes follow, start then end. Non-temporary cards and missing dates
                ' give zeros.
                completecardstr &= ChrW(validfrom0) & ChrW(validfrom1) & ChrW(validfrom2) & ChrW(validto3) & ChrW(validto4) & ChrW(validto5)

                Dim siteflag1 As Long = 0
                Dim siteflag2 As Long = 0
                Dim siteflag3 As Long = 0
                Dim siteflag4 As Long = 0

                Dim thisctr As Integer = 0

                ' Each group is sent as its low byte only, so these flag bits record which groups
                ' have a nonzero second byte. For example, group 300 sets its bit because 300 \
                ' 256 = 1, and it is written as 300 Mod 256 = 44. When a temporary group exists,
                ' it takes bit 0.
                If tmpgrp <> 0 Then
                    If (tmpgrp \ 256) Mod 256 > 0 Then
                        siteflag1 = siteflag1 Or 2 ^ thisctr
                    End If
                    thisctr = thisctr + 1
                End If

                For Each rw As DataRow In tmptable.Rows
                    ' A membership equal to the temporary group is skipped so it does not take a
                    ' second slot. Slot k maps to bit (k−1) Mod 8 of flag byte ((k−1) \ 8) + 1.
                    If rw("Number") <> tmpgrp Then
                        thisctr = thisctr + 1
                        Dim tmp As Long = (rw("Number") \ 256) Mod 256
                        Select Case thisctr
                            Case 1 To 8
                                If tmp >= 1 Then
                                    siteflag1 = siteflag1 Or 2 ^ (thisctr - 1)
                                End If
                            Case 9 To 16
                                If tmp >= 1 Then
                                    siteflag2 = siteflag2 Or 2 ^ (thisctr - 9)
                                End If
                            Case 17 To 24
                                If tmp >= 1 Then
                                    siteflag3 = siteflag3 Or 2 ^ (thisctr - 17)
                                End If
                            Case 25 To 32
                                If tmp >= 1 Then
                                    siteflag4 = siteflag4 Or 2 ^ (thisctr - 25)
                                End If
                        End Select
                    End If
                Next

                ' Only four flag bytes exist here, which covers 32 slots. Slots past 32 fall
                ' through the Select without setting a bit.
                completecardstr &= ChrW(siteflag1) & ChrW(siteflag2) & ChrW(siteflag3) & ChrW(siteflag4)

                ' The group low bytes are written in the same order as their flag bits: the
                ' temporary group first, then the memberships.
                If tmpgrp <> 0 Then
                    completecardstr &= ChrW(tmpgrp Mod 256)
                End If

                For Each rw As DataRow In tmptable.Rows
                    If tmpgrp <> rw("Number") Then
                        completecardstr &= ChrW(rw("Number") Mod 256)
                    End If
                Next

                ' Zeros are added for slots from the row count up to 29. For example, 4
                ' memberships give 26 zeros.
                For cnt = tmptable.Rows.Count To 29
                    completecardstr &= Chr(0)
                Next

                ' The GUID's dashed text loses its dashes, leaving 32 hex digits that become 16
                ' bytes in text order. A null ID gives 16 padding characters from Utils.Pad
                ' instead.
                If Not IsDBNull(r("ID")) Then
                    Dim tmpstr3 As String = r("ID").ToString.Replace("-", "")
                    For cnt = 1 To tmpstr3.Length Step 2
                        completecardstr &= ChrW(Convert.ToInt32(Utils.HexToDecimal(Mid(tmpstr3, cnt, 2))))
                    Next
                Else
                    completecardstr += Utils.Pad(" ", 16)
                End If
            End If

            ' Records shorter than 84 characters, such as void records, are zero-filled. The
            ' result then goes through Utils.Pad at 84.
            Do While completecardstr.Length < 84
                completecardstr += Chr(0)
            Loop

            completecardstr = Utils.Pad(completecardstr, 84)
        End If

        Return completecardstr
    End Function

    ''' <summary>
    ''' The 8-byte layout, in order: 8 card bytes, 3 PIN bytes, 6 validity bytes, modes, limited
    ''' uses, others and the group count. Next come 5 high-byte flag bytes, 40 group slots and 16
    ''' GUID bytes, then the first letters of the given name and surname, for 84 characters.
    ''' Code-type credentials return Nothing and are left out of the list.
    ''' </summary>
    Private Shared Function CreateCardFormatString(ByVal r As DataRow, ByVal panel As Panel, ByVal Deleteing As Boolean, ByVal CardCountDownEnabled As Boolean) As String
        Dim completecardstr As String = Nothing

        If Not IsDBNull(r("HexNumber")) AndAlso r("Type") <> CredentialTypeTypes.Code Then
            Dim cnt As Integer
            ' Sixteen hex digits give the 8 card bytes. For example, "ABCD" becomes 12 zeros
            ' followed by it.
            Dim tmpstr As String = r("HexNumber").ToString.PadLeft(16, "0")
            For cnt = 1 To tmpstr.Length Step 2
                completecardstr &= ChrW(Convert.ToInt32(Utils.HexToDecimal(Mid(tmpstr, cnt, 2))))
            Next

            If Not Deleteing Then
                Dim modes As Byte = 0
                Dim others As Byte = 0

                If CBool(r("PActive")) AndAlso CBool(r("IsActive")) Then
                    modes = modes Or CredentialModes.Active
                    modes = modes Or CredentialModes.IgnoreAPB
                End If

                If Not IsDBNull(r("Accessibility")) AndAlso CBool(r("Accessibility")) Then modes = modes Or CredentialModes.Accessibility
                If Not IsDBNull(r("HasLockdownAccess")) AndAlso Not CBool(r("HasLockdownAccess")) Then modes = modes Or CredentialModes.IgnoreLockdowm

                ' The PIN bytes are computed here but only appended after the validity dates are
                ' known, because this layout puts the PIN ahead of the modes.
                Dim PIN_Str As String = Hex(r("Pin")).PadLeft(6, "0")
                Dim PIN1 As Long = Convert.ToInt64(Utils.HexToDecimal(Mid(PIN_Str, 1, 2)))
                Dim PIN2 As Long = Convert.ToInt64(Utils.HexToDecimal(Mid(PIN_Str, 3, 2)))
                Dim PIN3 As Long = Convert.ToInt64(Utils.HexToDecimal(Mid(PIN_Str, 5, 2)))

                Dim hastempvales As Boolean = False
                Dim validfrom0, validfrom1, validfrom2 As Integer
                If Not IsDBNull(r("ValidFrom")) And r("IsTemporary") Then
                    Dim difcnt As Integer = DateDiff("d", r("ValidFrom"), Now) 'This difcnt thing was in the old version I dono why
                    Dim tmpvalfromdate As Date = CDate(r("ValidFrom"))
                    Dim tmpvalfromday As Integer = tmpvalfromdate.Day
                    Dim tmpvalfrommonth As Integer = tmpvalfromdate.Month
                    Dim tmpvalfromyear As Integer = tmpvalfromdate.Year
                    Dim tmpvalfromhour As Integer = tmpvalfromdate.Hour

                    If tmpvalfromyear > 1999 Then
                        tmpvalfromyear = tmpvalfromyear - 2000
                    Else
                        tmpvalfromyear = tmpvalfromyear - 1900
                    End If

                    If tmpvalfromday > 15 Then
                        tmpvalfromday = tmpvalfromday And 15
                        tmpvalfromyear = tmpvalfromyear Or 128
                    End If
                    Dim tmpdaystr As String = (Hex(tmpvalfromday) & Hex(tmpvalfrommonth))
                    validfrom0 = Convert.ToInt32(Utils.HexToDecimal(tmpdaystr))
                    validfrom1 = tmpvalfromyear
                    validfrom2 = Utils.HexToDec(tmpvalfromhour)
                    hastempvales = True
                Else
                    validfrom0 = 0 : validfrom1 = 0 : validfrom2 = 0
                    hastempvales = False
                End If

                Dim validto3, validto4, validto5 As Integer
                If Not IsDBNull(r("ValidTo")) And r("IsTemporary") Then
                    Dim difcnt As Integer = DateDiff("d", r("ValidTo"), Now)
                    Dim tmpvalfromdate As Date = CDate(r("ValidTo"))
                    Dim tmpvalfromday As Integer = tmpvalfromdate.Day
                    Dim tmpvalfrommonth As Integer = tmpvalfromdate.Month
                    Dim tmpvalfromyear As Integer = tmpvalfromdate.Year
                    Dim tmpvalfromhour As Integer = tmpvalfromdate.Hour

                    If tmpvalfromyear > 1999 Then
                        tmpvalfromyear = tmpvalfromyear - 2000
                    Else
                        tmpvalfromyear = tmpvalfromyear - 1900
                    End If

                    If tmpvalfromday > 15 Then
                        tmpvalfromday = tmpvalfromday And 15
                        tmpvalfromyear = tmpvalfromyear Or 128
                    End If
                    Dim tmpdaystr As String = (Hex(tmpvalfromday) & Hex(tmpvalfrommonth))
                    validto3 = Convert.ToInt32(Utils.HexToDecimal(tmpdaystr))
                    validto4 = tmpvalfromyear
                    validto5 = Utils.HexToDec(tmpvalfromhour)
                    hastempvales = True
                Else
                    validto3 = 0 : validto4 = 0 : validto5 = 0
                    hastempvales = False
                End If

                ' The mode rules for temporary cards match the 17-byte builder, including the
                ' panel time-zone shift and the final test on the ValidTo result.
                If hastempvales = True Then
                    If IsDBNull(r("TemporaryGroup_ID")) AndAlso r("IsTemporary") Then
                        modes = modes And Not CredentialModes.IgnoreAPB
                        Dim tempdate As Date = Date.Now
                        If panel.TimeZone <> TimeZoneInfo.Local.Id Then
                            Dim ptz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(panel.TimeZone)
                            If Not ptz Is Nothing Then
                                Dim tmpnow As Date = TimeZoneInfo.ConvertTime(Now, ptz)
                                tempdate = tempdate.Add(tmpnow.Subtract(Now))
                            End If
                        End If
                        If r("ValidTo") > tempdate Then

                            modes = modes Or 2
                        End If
                    End If
                End If

                ' In this layout the PIN and validity bytes come before the mode byte. The
                ' countdown rule below changes only the mode byte, which is why it can still run
                ' after them.
                completecardstr &= ChrW(PIN1) & ChrW(PIN2) & ChrW(PIN3) & ChrW(validfrom0) & ChrW(validfrom1) & ChrW(validfrom2) & ChrW(validto3) & ChrW(validto4) & ChrW(validto5)

                If Not IsDBNull(r("LimitedUses")) AndAlso r("IsTemporary") AndAlso r("LimitedUses") = 0 AndAlso CardCountDownEnabled Then
                    modes = 0
                End If

                completecardstr &= ChrW(modes)

                If Not IsDBNull(r("LimitedUses")) AndAlso r("IsTemporary") Then
                    completecardstr += ChrW(r("LimitedUses"))
                Else
                    completecardstr += ChrW(0)
                End If

                Dim tmpgrp As Integer = 0

                If Not IsDBNull(r("TemporaryGroup_ID")) AndAlso r("IsTemporary") Then

                    Using SQLConnection As DbConnection = DAL.Common.GetNewConnection()
                        Using Comm As DbCommand = DAL.Common.GetNewCommand("SELECT [Group].Number FROM [Group] WITH (NOLOCK) WHERE [Group].ID = @Group_ID ", SQLConnection)
                            Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Group_ID", DAL.DbDataType.UniqueIdentifier, 16, r("TemporaryGroup_ID")))

                            SQLConnection.Open()
                            Using Reader As DbDataReader = Comm.ExecuteReader

                                If Reader.HasRows Then
                                    Reader.Read()
                                    tmpgrp = Reader("Number")

                                    others = others Or CredentialOthers.IsTempGroup
                                    If Not IsDBNull(r("ValidFrom")) Then
                                        If CDate(r("ValidFrom")).Date <= Now.Date Then
                                            If Not IsDBNull(r("ValidTo")) Then
                                                If CDate(r("ValidTo")).Date >= Now.Date Then
                                                    others = others Or CredentialOthers.TempGroupFlag 'only set when temp group is active (see below)
                                                End If
                                            End If
                                        End If
                                    End If

                                    If IsDBNull(r("ValidFrom")) AndAlso IsDBNull(r("ValidTo")) AndAlso Not IsDBNull(r("LimitedUses")) AndAlso r("LimitedUses") > 0 Then
                                        others = others Or CredentialOthers.TempGroupFlag
                                    End If
                                End If
                            End Using
                            SQLConnection.Close()
                        End Using
                    End Using
                End If

                completecardstr &= ChrW(others)

                ' No row cap applies here. Memberships beyond 40 still write their low bytes,
                ' which lengthens the record before Utils.Pad is applied.
                Dim SelCom As String = "SELECT [Group].Number FROM [Group]  WITH (NOLOCK) " &
                                        "INNER JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Group_ID = [Group].ID WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID " &
                                        "ORDER BY [Group].Number "
                Dim tmptable As New DataTable
                ' The connection is created inline and handed to FillDataTable. Only the command
                ' sits in the Using block.
                Using Comm As DbCommand = DAL.Common.GetNewCommand(SelCom, DAL.Common.GetNewConnection())
                    Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DAL.DbDataType.UniqueIdentifier, 16, r("ID")))
                    Comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, panel.Site_ID))
                    DAL.Common.FillDataTable(Comm, tmptable)
                End Using

                completecardstr &= ChrW(tmptable.Rows.Count)

                Dim siteflag1 As Long = 0
                Dim siteflag2 As Long = 0
                Dim siteflag3 As Long = 0
                Dim siteflag4 As Long = 0
                ' A fifth flag byte extends the high-byte flags to slots 33–40, which matches the
                ' 40 group slots of this layout.
                Dim siteflag5 As Long = 0

                Dim thisctr As Integer = 0

                If tmpgrp <> 0 Then
                    If (tmpgrp \ 256) Mod 256 > 0 Then
                        siteflag1 = siteflag1 Or 2 ^ thisctr
                    End If
                    thisctr = thisctr + 1
                End If

                For Each rw As DataRow In tmptable.Rows
                    If rw("Number") <> tmpgrp Then
                        thisctr = thisctr + 1
                        Dim tmp As Long = (rw("Number") \ 256) Mod 256
                        Select Case thisctr
                            Case 1 To 8
                                If tmp >= 1 Then
                                    siteflag1 = siteflag1 Or 2 ^ (thisctr - 1)
                                End If
                            Case 9 To 16
                                If tmp >= 1 Then
                                    siteflag2 = siteflag2 Or 2 ^ (thisctr - 9)
                                End If
                            Case 17 To 24
                                If tmp >= 1 Then
                                    siteflag3 = siteflag3 Or 2 ^ (thisctr - 17)
                                End If
                            Case 25 To 32
                                If tmp >= 1 Then
                                    siteflag4 = siteflag4 Or 2 ^ (thisctr - 25)
                                End If
                            ' Slots above 32 go to the fifth byte at bit (slot − 33). Slot 40 uses
                            ' bit 7, the last bit that fits in one character.
                            Case Else
                                If tmp >= 1 Then
                                    siteflag5 = siteflag5 Or 2 ^ (thisctr - 33)
                                End If
                        End Select
                    End If
                Next

                completecardstr &= ChrW(siteflag1) & ChrW(siteflag2) & ChrW(siteflag3) & ChrW(siteflag4) & ChrW(siteflag5)

                If tmpgrp <> 0 Then
                    completecardstr &= ChrW(tmpgrp Mod 256)
                End If

                For Each rw As DataRow In tmptable.Rows
                    If tmpgrp <> rw("Number") Then
                        completecardstr &= ChrW(rw("Number") Mod 256)
                    End If
                Next

                ' Zeros are added for slots from the row count up to 39, for example 36 zeros when
                ' there are 4 memberships.
                For cnt = tmptable.Rows.Count To 39
                    completecardstr &= Chr(0)
                Next

                If Not IsDBNull(r("ID")) Then
                    Dim tmpstr3 As String = r("ID").ToString.Replace("-", "")
                    For cnt = 1 To tmpstr3.Length Step 2
                        completecardstr &= ChrW(Convert.ToInt32(Utils.HexToDecimal(Mid(tmpstr3, cnt, 2))))
                    Next
                Else
                    completecardstr += Utils.Pad(" ", 16)
                End If

                ' The holder's initials close the record. A missing given name or surname is sent
                ' as "?".
                If Not IsDBNull(r("GivenName")) Then completecardstr += Left(r("GivenName"), 1) Else completecardstr += Chr(63)
                If Not IsDBNull(r("Surname")) Then completecardstr += Left(r("Surname"), 1) Else completecardstr += Utils.Pad("?", 1)
            End If

            ' A full record is already 84 characters when it has at most 40 group slots. This loop
            ' mainly lengthens void records.
            Do While completecardstr.Length < 84
                completecardstr += Chr(0)
            Loop

            completecardstr = Utils.Pad(completecardstr, 84)
        End If

        Return completecardstr
    End Function

    'takes in the Credentials array that is retrieved from the database and builds up the array that will be sent to the panel
    Public Shared Sub CreateUpdateCardPackage(ByRef Credentials As List(Of String), ByRef Index As Integer, ByRef CPkg As String, ByRef PKgLen As Integer,
                              ByRef PkgChkSum As Long, ByRef datalen As Integer, ByVal UpdateAllCards As Boolean, ByVal In17ByteMode As Boolean)

        ' Starting at Index, whole 84-character records are appended to CPkg, with bytes of 16
        ' doubled and counted in datalen and PkgChkSum. Index = -1 instead sends a single
        ' delete-all record. With UpdateAllCards, an end marker record follows once the list is
        ' exhausted.
        Dim cnt1, cnt2 As Integer
        Dim SendArraySize As Integer = 84
        Dim tmpvariant As String
        ' The cap is 1,260 bytes, which is fifteen 84-byte records when no byte needs doubling.
        Dim MaxAllowedCardArraySize As Integer = 60 * 21
        ' CPkg, the record count and the checksum restart for each packet. Datalen carries on from
        ' the caller and is added to.
        CPkg = Nothing : PKgLen = 0 : PkgChkSum = 0

        'send package to delete all cards
        If Index = -1 Then
            ' The delete-all record is 84 bytes, all zero except positions 16 and 18, which hold
            ' 16. Each of those is doubled, so this record adds 86 to datalen.
            For cnt1 = 1 To 84
                If cnt1 = 18 Or cnt1 = 16 Then
                    tmpvariant = Chr(16)
                Else
                    tmpvariant = Chr(0)
                End If
                CPkg += tmpvariant
                datalen += 1
                PkgChkSum += Utils.AscB(tmpvariant)

                ' A data byte of 16 would look like the DLE framing byte. It is sent twice, and
                ' both copies count toward the length and the checksum.
                If Utils.AscB(tmpvariant) = 16 Then
                    CPkg += tmpvariant
                    datalen += 1
                    PkgChkSum += 16
                End If
            Next
            PKgLen = PKgLen + 1
            Exit Sub
        Else
            ' When Index is past the end, no record is added, and Index is still set below from
            ' cnt1.
            If Index <= Credentials.Count Then
                For cnt1 = Index To Credentials.Count - 1
                    For cnt2 = 1 To SendArraySize
                        ' Each character is reduced to its byte value through Utils.AscB before
                        ' being appended, so records built with ChrW stay byte-sized.
                        tmpvariant = ChrW(Utils.AscB(Mid(Credentials.Item(cnt1), cnt2, 1)))
                        CPkg += tmpvariant
                        datalen += 1
                        PkgChkSum += Utils.AscB(tmpvariant)

                        If Utils.AscB(tmpvariant) = 16 Then
                            CPkg += tmpvariant
                            datalen += 1
                            PkgChkSum += 16
                        End If
                    Next
                    PKgLen = PKgLen + 1
                    ' Stop when the next record, its doubled 16s included, would pass the cap.
                    ' Example: at 1197 bytes, 1197 + 84 = 1281 > 1260, so the packet closes.
                    Dim nextrec As String = If(cnt1 + 1 < Credentials.Count, Left(Credentials.Item(cnt1 + 1), SendArraySize), "")
                    If datalen + SendArraySize + nextrec.Length - nextrec.Replace(ChrW(16), "").Length > MaxAllowedCardArraySize Then Exit For
                Next

                ' The list counts as exhausted only when the loop ran to completion, which leaves
                ' cnt1 equal to Credentials.Count. An early Exit For leaves cnt1 at the last
                ' record sent.
                If UpdateAllCards And cnt1 >= Credentials.Count Then
                    For cnt2 = 1 To 84

                        If cnt2 = 18 Or cnt2 = 16 Then
                            tmpvariant = Chr(32)
                        Else
                            'The first 3 bytes of the packets we send to a v2 reader are reserved for IAM data.
                            If In17ByteMode AndAlso (cnt2 >= 22 AndAlso cnt2 <= 24) Then
                                tmpvariant = ChrW(255)
                            Else
                                tmpvariant = Chr(0)
                            End If
                        End If
                        CPkg += tmpvariant
                        datalen += 1
                        PkgChkSum += Utils.AscB(tmpvariant)

                        If Utils.AscB(tmpvariant) = 16 Then
                            CPkg += tmpvariant
                            datalen += 1
                            PkgChkSum += 16
                        End If
                    Next

                    ' The end marker counts as one more record in the packet header.
                    PKgLen += 1
                End If
            End If
        End If

        ' After an early stop, Index points to the first unsent record. After a full run it
        ' becomes Count + 1, so the next call adds nothing. The delete-all path exits before this
        ' line and leaves Index at -1.
        Index = cnt1 + 1
    End Sub

    '  takes in the Credentials array that is retrieved from the database and builds up the array that will be sent to the panel
    'Take each credential from database and strip out just the card number (into array)
    Public Shared Sub CreateDelCardPackage(ByRef Credentials As List(Of String), ByRef Index As Integer, ByRef CPkg As String, ByRef PKgLen As Integer,
                              ByRef PkgChkSum As Long, ByRef datalen As Integer, ByRef CommsObj As Comms)
        ' Copies only the card-number bytes of each record into the body, with the same
        ' 16-doubling, length and checksum rules as the update packet.
        CPkg = Nothing : PKgLen = 0 : PkgChkSum = 0
        Dim MaxAllowedDeleteCardArraySize As Integer = 61
        Dim cnt1, cnt2 As Integer

        ' The card number is 17 bytes in 17-byte mode and 8 bytes otherwise, matching the lengths
        ' the two builders give it.
        Dim CardLength As Integer = If(CommsObj.In17ByteMode, 17, 8)

        If Index <= Credentials.Count Then
            For cnt1 = Index To Credentials.Count - 1

                For cnt2 = 1 To CardLength
                    CPkg += ChrW(Utils.AscB(Mid(Credentials.Item(cnt1), cnt2, 1)))
                    datalen += 1
                    PkgChkSum += Utils.AscB(Mid(Credentials.Item(cnt1), cnt2, 1))

                    If Utils.AscB(Mid(Credentials.Item(cnt1), cnt2, 1)) = 16 Then
                        CPkg += ChrW(Utils.AscB(Mid(Credentials.Item(cnt1), cnt2, 1)))
                        PkgChkSum += 16
                        datalen += 1
                    End If
                Next
                PKgLen = PKgLen + 1
                ' The cap is checked after a card is added. Starting from zero with 8-byte cards
                ' and no 16s, the eighth card lifts datalen to 64 and ends the packet. With
                ' 17-byte cards, the fourth card reaches 68.
                If datalen + 3 >= MaxAllowedDeleteCardArraySize Then Exit For
            Next
            ' Index is updated only when at least one pass was possible. A call with Index past
            ' the end leaves it unchanged.
            Index = cnt1 + 1
        End If
    End Sub
    '  Build up the sendstring that will send the data to the panel

    'Builds a package containing credentials
    Public Shared Sub MakeCardPackage(ByVal VoidCard As Integer, ByRef pkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long,
                                      ByRef datalen As Integer, ByRef SNum As String, ByVal UpdateAllCards As Boolean)
        ' Wraps the body in a frame: DLE STX, the serial, an opcode, 255 and the record count,
        ' then the body, then DLE ETX, two length bytes and two checksum bytes. Header bytes are
        ' added to the checksum here because the body routines counted only the data.
        Dim VID, DiffVID As String
        Dim cnt As Integer

        If UpdateAllCards Then
            ' Full-update packets use opcode "G", whose code 71 is added to the checksum.
            DiffVID = Chr(16) & Chr(2) & SNum & "G" & ChrW(255) & ChrW(PKgLen)
            PkgChkSum += 16 + 2 + 71 + 255 + PKgLen
        Else
            ' A nonzero VoidCard selects "%" for deletion; zero selects "8" for changed cards.
            DiffVID = Chr(16) & Chr(2) & SNum & ChrW(If(VoidCard <> False, Asc("%"), Asc("8"))) & ChrW(255) & ChrW(PKgLen)
            PkgChkSum += 16 + 2 + (If(VoidCard <> False, Asc("%"), Asc("8"))) + 255 + PKgLen
        End If
        ' These 5 cover DLE, STX, the opcode, 255 and the record count. The serial's 7 bytes and
        ' the closing DLE ETX are added below.
        datalen += 5

        ' A record count of 16 is itself a DLE value, so it is doubled like any data byte.
        If PKgLen = 16 Then
            datalen = datalen + 1
            DiffVID += Chr(16)
            PkgChkSum += 16
        End If

        ' Exactly seven serial characters go into the checksum and the length, whatever the length
        ' of SNum.
        For cnt = 1 To 7
            PkgChkSum += Utils.AscB(Mid(SNum, cnt, 1))
        Next
        datalen += 7
        ' The closing DLE (16) and ETX (3) are counted before the length bytes are derived.
        PkgChkSum += 16 + 3
        datalen = datalen + 2

        ' The length goes out low byte first, and both bytes are added to the checksum. For
        ' example, a datalen of 272 gives low 16 and high 1, so the low byte is doubled.
        Dim tmplow As Integer = datalen Mod 256
        Dim tmphigh As Integer = (datalen \ 256) Mod 256
        PkgChkSum += tmplow + tmphigh
        VID = Chr(16) & Chr(3) & ChrW(tmplow)
        If tmplow = 16 Then
            VID += Chr(16)
            PkgChkSum += 16
        End If
        VID += ChrW(tmphigh)
        If tmphigh = 16 Then
            VID += Chr(16)
            PkgChkSum += 16
        End If

        ' Only the low 16 bits of the checksum are sent, low byte first. A byte equal to 16 is
        ' doubled but not added to the checksum again.
        Dim tmplowchk As Integer = PkgChkSum Mod 256
        Dim tmphighchk As Integer = (PkgChkSum \ 256) Mod 256
        VID += ChrW(tmplowchk)
        If tmplowchk = 16 Then
            VID += Chr(16)
        End If
        VID += ChrW(tmphighchk)
        If tmphighchk = 16 Then
            VID += Chr(16)
        End If

        ' The finished frame replaces pkg: header, then the stuffed body, then the trailer.
        pkg = DiffVID & pkg & VID
    End Sub

    'Handles change credential screen on Hide/Show making a card
    Public Shared Sub SetCardUploadStatus(ByVal thisstatus As String, ByVal thiscardid As String, ByVal Site_ID As Guid, ByVal Panel_ID As Guid)
        ' Queues a status package for one card on the given panel and site, passing zero event ids
        ' and no panel code.
        Dim tmpPkgtype As Integer = Enums.PackageType.SETPANEL_UPLOADCHANGEDCARDS
        Dim tmpevent_log_id As Long = 0
        Dim tmppanel_event_id As Long = 0
        Dim tmppanelcode As String = Nothing
        PackagesComm.CreatePackage(tmpPkgtype, thiscardid, tmpevent_log_id, tmppanel_event_id, tmppanelcode, thisstatus, Panel_ID, Site_ID)
    End Sub

    ''' <summary>
    ''' Builds a one-record packet body. Index = -1 marks positions 16 and 18 with 16, each doubled,
    ''' for delete-all. Any other Index marks them with 32, like the end marker of the update
    ''' packet. Index itself is not changed, and datalen is added to.
    ''' </summary>
    Public Shared Sub CreateDeleteAllCardPackage(ByRef Index As Integer, ByRef CPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef datalen As Integer)
        CPkg = Nothing : PKgLen = 0 : PkgChkSum = 0

        For cnt1 = 1 To 84
            Dim tmpvariant As String
            If cnt1 = 18 Or cnt1 = 16 Then
                If Index = -1 Then 'just want to delete all
                    tmpvariant = Chr(16)
                Else
                    tmpvariant = Chr(32)
                End If
            Else
                tmpvariant = Chr(0)
            End If
            CPkg += tmpvariant
            datalen += 1
            PkgChkSum += Utils.AscB(tmpvariant)

            If Utils.AscB(tmpvariant) = 16 Then
                CPkg += tmpvariant
                datalen += 1
                PkgChkSum += 16
            End If
        Next
        PKgLen += 1
    End Sub

    ''' <summary>
    ''' Reads one status bit from the panel and reports whether card countdown is on. If any poll
    ''' fails or the reply is too short, the function falls through to False.
    ''' </summary>
    Public Shared Function CheckIfCardCountDownEnabled(ByVal SerialNumber As String, ByVal ACUType As Integer) As Boolean
        Dim tmpstr As String = String.Empty
        Dim thispacket As String = String.Empty
        Select Case ACUType
            ' For these panel types, the byte at status address 32848 is read and bit string
            ' position 2 of its last 8 characters decides.
            Case Enums.PanelType.Type2000R, Enums.PanelType.Type8000R, 12 To 14
                If Status.PollPanelTypeStatus(SerialNumber, tmpstr, 32848, 1, 0, thispacket) Then
                    Dim thisbytestatus As String = Utils.LongToBinary(Utils.AscB(thispacket), True, False)
                    If Len(thisbytestatus) > 7 Then
                        thisbytestatus = Right(thisbytestatus, 8)
                        If Mid(thisbytestatus, 2, 1) = "1" Then Return True
                    End If
                End If
            Case Else
                Dim tmpstring As String
                Dim HasMajorVer6 As Boolean = False

                ' Other panels are first asked for six bytes at address 33008. Each byte is turned
                ' into text with calcden2hex, and the pieces are joined.
                If Status.PollPanelTypeStatus(SerialNumber, tmpstr, 33008, 6, 0, thispacket) Then
                    tmpstring = Utils.calcden2hex(Utils.AscB(Mid(thispacket, 1, 1))) &
                                    Utils.calcden2hex(Utils.AscB(Mid(thispacket, 2, 1))) &
                                    Utils.calcden2hex(Utils.AscB(Mid(thispacket, 3, 1))) &
                                    Utils.calcden2hex(Utils.AscB(Mid(thispacket, 4, 1))) &
                                    Utils.calcden2hex(Utils.AscB(Mid(thispacket, 5, 1))) &
                                    Utils.calcden2hex(Utils.AscB(Mid(thispacket, 6, 1)))

                    ' Characters 3–4 of the joined text, read with Val, must be at least 6 for the
                    ' newer flag location to be used.
                    If Val(Mid(tmpstring, 3, 2)) >= 6 Then HasMajorVer6 = True
                End If
                If HasMajorVer6 Then
                    ' Newer panels keep the flag in the byte at address 246. AscB's result is
                    ' stored back into thispacket as text before its 8-bit string is tested at
                    ' position 2.
                    If Status.PollPanelTypeStatus(SerialNumber, tmpstr, 246, 1, 0, thispacket) Then
                        thispacket = Utils.AscB(thispacket)
                        If IsNumeric(thispacket) Then
                            Dim thisbytestatus As String = Utils.LongToBinary(thispacket, False, False)
                            If Len(thisbytestatus) > 7 Then
                                thisbytestatus = Right(thisbytestatus, 8)
                                If Mid(thisbytestatus, 2, 1) = "1" Then Return True
                            End If
                        End If
                    End If
                Else
                    ' Older panels read address 32848 again, and the 8-character string is
                    ' reversed before position 7 is tested. Reversed position 7 is original
                    ' position 2, the same character the first case tests.
                    If Status.PollPanelTypeStatus(SerialNumber, tmpstr, 32848, 1, 0, thispacket) Then
                        Dim thisbytestatus As String = Utils.LongToBinary(Utils.AscB(thispacket), True, False)
                        Dim newbytestatus As String = String.Empty
                        If Len(thisbytestatus) > 7 Then
                            thisbytestatus = Right(thisbytestatus, 8)
                            Dim tmpcnt As Integer
                            For tmpcnt = 8 To 1 Step -1
                                newbytestatus += Mid(thisbytestatus, tmpcnt, 1)
                            Next
                            If Mid(newbytestatus, 7, 1) = "1" Then Return True
                        End If
                    End If
                End If
        End Select

        'If we get here something went wrong. Return false.
        Return False
    End Function
End Class
