''' <summary>
''' A credential (Credential, linked to its person by PersonCredentials) with its per-site
''' settings.
''' </summary>
Public Class Credential
    Inherits Base

    Private _settingsBySite As List(Of CredentialSettingsBySite)

    Public Property Person As Person
    Public Property Type As Enums.CredentialType
    Public Property CardFormat As CardFormat
    Private _cardNumber As String

    ''' <summary>
    ''' The card number; one that another credential (not deleted) already has is refused.
    ''' </summary>
    Public Property CardNumber As String
        Get
            Return _cardNumber
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) AndAlso value <> _cardNumber AndAlso
               CInt(DAL.ExecuteScalar("SELECT COUNT(*) FROM Credential WHERE Number = @Number AND Deleted = 0 AND ID <> @ID", "@Number", value, "@ID", ID)) > 0 Then
                Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("CardNumberInUse"))
            End If
            _cardNumber = value
        End Set
    End Property
    Public Property PINNumber As Integer
    Public Property Description As String
    Public Property IsActive As Boolean = True
    Public Property HasLockdownAccess As Boolean
    Public Property RegistrationKey As String

    ''' <summary>
    ''' The owner; the same object as Person.
    ''' </summary>
    Public ReadOnly Property Parent As Object
        Get
            Return Person
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return If(String.IsNullOrEmpty(Description), CardNumber, Description)
        End Get
    End Property

    Friend Shared Function FromRow(row As DataRow, person As Person) As Credential
        Dim formatID As Guid = DAL.Field(Of Guid)(row, "CardFormat_ID")
        Return New Credential() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Person = person, .Type = DAL.Field(Of Enums.CredentialType)(row, "Type"),
                                      .CardFormat = ApplicationSettings.CardFormats.FirstOrDefault(Function(f) f.ID = formatID),
                                      ._cardNumber = DAL.Field(Of String)(row, "Number"), .PINNumber = DAL.Field(Of Integer)(row, "PIN"),
                                      .Description = DAL.Field(Of String)(row, "Description"), .IsActive = DAL.Field(Of Boolean)(row, "IsActive"),
                                      .HasLockdownAccess = DAL.Field(Of Boolean)(row, "HasLockdownAccess"), .RegistrationKey = DAL.Field(Of String)(row, "RegistrationKey"), .IsNew = False}
    End Function

    Public ReadOnly Property SettingsBySite As List(Of CredentialSettingsBySite)
        Get
            If _settingsBySite Is Nothing Then _settingsBySite = CredentialSettingsBySite.LoadForCredential(Me)
            Return _settingsBySite
        End Get
    End Property

    Public Function HasSettingsForSite(site As Site) As Boolean
        Return SettingsBySite.Any(Function(s) s.Site = site)
    End Function

    Public Function GetSettingsForSite(site As Site) As CredentialSettingsBySite
        Return SettingsBySite.FirstOrDefault(Function(s) s.Site = site)
    End Function

    Public Function AddToSite(site As Site) As CredentialSettingsBySite
        Dim settings As CredentialSettingsBySite = GetSettingsForSite(site)
        If settings Is Nothing Then
            settings = New CredentialSettingsBySite() With {.Credential = Me, .Site = site}
            SettingsBySite.Add(settings)
        End If
        Return settings
    End Function

    Public Function RemoveFromSite(site As Site) As Boolean
        Return SettingsBySite.RemoveAll(Function(s) s.Site = site) > 0
    End Function

    ''' <summary>
    ''' Copies the groups, temporary options and best-room settings of one site to other sites.
    ''' </summary>
    Public Function CloneSettingsToSites(sites As List(Of Site), source As CredentialSettingsBySite, groupBehaviour As Enums.CopyBehaviourOptions, temporaryBehaviour As Enums.CopyBehaviourOptions, bestRoomBehaviour As Enums.CopyBehaviourOptions) As List(Of CredentialSettingsBySite)
        Dim changed As New List(Of CredentialSettingsBySite)
        For Each site As Site In sites.Where(Function(s) s <> source.Site)
            Dim target As CredentialSettingsBySite = AddToSite(site)
            If CopyApplies(groupBehaviour, target.AssignedGroups.Count = 0) Then
                ' Groups are matched by number, as each site has its own group objects.
                target.AssignedGroups.Clear()
                target.AssignedGroups.AddRange(site.Groups.Where(Function(g) source.AssignedGroups.Any(Function(sg) sg.Number = g.Number)))
            End If
            If CopyApplies(temporaryBehaviour, Not target.IsTemporary) Then
                target.IsTemporary = source.IsTemporary
                target.ValidFrom = source.ValidFrom
                target.ValidTo = source.ValidTo
                target.LimitedUses = source.LimitedUses
                target.TemporaryGroup = If(source.TemporaryGroup Is Nothing, Nothing, site.Groups.FirstOrDefault(Function(g) g.Number = source.TemporaryGroup.Number))
            End If
            If CopyApplies(bestRoomBehaviour, Not target.EnableDeadboltOverride AndAlso Not target.EnablePresent2DoorToggle) Then
                target.EnableDeadboltOverride = source.EnableDeadboltOverride
                target.EnablePresent2DoorToggle = source.EnablePresent2DoorToggle
            End If
            changed.Add(target)
        Next
        Return changed
    End Function

    ''' <summary>
    ''' Whether a copy option applies to a target whose setting is empty or not.
    ''' </summary>
    Private Shared Function CopyApplies(behaviour As Enums.CopyBehaviourOptions, targetIsEmpty As Boolean) As Boolean
        Select Case behaviour
            Case Enums.CopyBehaviourOptions.OverwriteAll : Return True
            Case Enums.CopyBehaviourOptions.OverwriteEmptySettings : Return targetIsEmpty
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Card number of a batch card: ".batch-number", with the one leading character that disaster
    ''' recovery writes and the credential's view model reads past.
    ''' </summary>
    Public Shared Function ConstructCardNumber(type As Enums.CredentialType, cardFormat As CardFormat, batchNumber As String, batchCardNumber As String) As String
        If String.IsNullOrEmpty(batchCardNumber) Then Throw New ArgumentException(Utils.GetResource("RequiredCardNumber"), NameOf(batchCardNumber))
        If String.IsNullOrEmpty(batchNumber) Then Return batchCardNumber
        Return $".{batchNumber}-{batchCardNumber}"
    End Function

    ''' <summary>
    ''' The card as the panel's record holds it, in hex (HexNumber, which the comms service sends):
    ''' a single number in hex (1234 is 4D2), a Biometric number as it is (hex already), a batch
    ''' card packed as disaster recovery reads it back: the batch from bit 20 in hex (Aurora), from
    ''' bit 19 (iCLASS) or from bit 16, the number below it. Nothing when it is not a number. It is
    ''' stored left-padded to the panel's 16 digits (00000000000004D2), as disaster recovery writes
    ''' it and the comms service looks a card-only transaction up.
    ''' </summary>
    Private Function PanelHexNumber() As String
        If Type = Enums.CredentialType.Biometric Then Return CardNumber
        Dim parts As String() = CardNumber.TrimStart("."c).Split("-"c)
        Dim aurora As Boolean = Type = Enums.CredentialType.Aurora
        Dim batch, number As Long
        If Not Long.TryParse(parts.Last(), number) OrElse Not Long.TryParse(parts(0), If(aurora, Globalization.NumberStyles.HexNumber, Globalization.NumberStyles.Integer), Nothing, batch) Then Return Nothing
        If parts.Length = 1 Then Return Hex(number)
        Return Hex(batch << If(aurora, 20, If(Type = Enums.CredentialType.iCLASS, 19, 16)) Or number)
    End Function

    ''' <summary>
    ''' What names the credential to a user: its type, and its number once it has one.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return If(String.IsNullOrEmpty(CardNumber), Type.ToString(), $"{Type} {CardNumber}")
    End Function

    Public Function Validate(errors As List(Of ValvivioValidationError)) As Boolean
        Dim count As Integer = errors.Count
        If String.IsNullOrWhiteSpace(CardNumber) Then errors.Add(New ValvivioValidationError(Me, Utils.GetResource("RequiredCardNumber"), NameOf(CardNumber)))
        For Each settings As CredentialSettingsBySite In SettingsBySite
            settings.Validate(errors)
        Next
        Return errors.Count = count
    End Function

    Public Sub RejectChanges()
        _settingsBySite = Nothing
    End Sub

    ''' <summary>
    ''' Statements that write the credential, its link to the person and its site settings.
    ''' </summary>
    Friend Sub AppendSaveStatements(statements As List(Of Object()))
        Dim fields As Object() = {"@ID", ID, "@Number", CardNumber, "@PIN", PINNumber, "@Type", CInt(Type), "@IsActive", IsActive, "@HasLockdownAccess", HasLockdownAccess,
                                  "@CardFormat_ID", If(CardFormat Is Nothing, Nothing, CObj(CardFormat.ID)), "@Description", Description, "@RegistrationKey", RegistrationKey,
                                  "@LastUpdate", Date.UtcNow, "@LastUpdateBy", Person.CurrentPrincipalID()}
        If IsNew Then
            statements.Add(New Object() {"INSERT INTO Credential (ID, Number, HexNumber, PIN, Type, IsActive, HasLockdownAccess, CardFormat_ID, Description, RegistrationKey, LastUpdate, LastUpdateBy) VALUES (@ID, @Number, @HexNumber, @PIN, @Type, @IsActive, @HasLockdownAccess, @CardFormat_ID, @Description, @RegistrationKey, @LastUpdate, @LastUpdateBy)", "@HexNumber", PanelHexNumber()?.PadLeft(16, "0"c)}.Concat(fields).ToArray())
            statements.Add(New Object() {"INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES (@Person_ID, @ID)", "@Person_ID", Person.ID, "@ID", ID})
        Else
            statements.Add(New Object() {"UPDATE Credential SET Number = @Number, PIN = @PIN, Type = @Type, IsActive = @IsActive, HasLockdownAccess = @HasLockdownAccess, CardFormat_ID = @CardFormat_ID, Description = @Description, RegistrationKey = @RegistrationKey, LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE ID = @ID"}.Concat(fields).ToArray())
        End If
        If _settingsBySite Is Nothing Then Return

        statements.Add(New Object() {"UPDATE CredentialSettingsBySite SET Deleted = 1 WHERE Credential_ID = @ID", "@ID", ID})
        For Each settings As CredentialSettingsBySite In _settingsBySite
            settings.AppendSaveStatements(statements)
        Next
    End Sub

    ''' <summary>
    ''' The statement that marks the credential deleted.
    ''' </summary>
    Friend Function DeleteStatement() As Object()
        Return New Object() {"UPDATE Credential SET Deleted = 1, LastUpdate = @LastUpdate WHERE ID = @Credential_ID", "@LastUpdate", Date.UtcNow, "@Credential_ID", ID}
    End Function

    ''' <summary>
    ''' Queues the card update ("N" new, "U" changed) or removal ("D") for the panels of the
    ''' credential's sites, and marks their E-Plex locks for a new list.
    ''' </summary>
    Friend Sub QueuePackages(updateType As String)
        DAL.ExecuteNonQuery("EXEC sp_CredentialPackages @CredentialID = @CredentialID, @UpdateType = @UpdateType", "@CredentialID", ID, "@UpdateType", updateType)
        DAL.ExecuteNonQuery("EXEC sp_MarkLocksDirtyByCredential @Credential_ID = @CredentialID", "@CredentialID", ID)
    End Sub
End Class

Public Class CredentialList
    Inherits List(Of Credential)

    Private ReadOnly _person As Person

    Friend Sub New(person As Person)
        _person = person
        If person.IsNew Then Return
        AddRange(From row As DataRow In DAL.FillDataTable("SELECT c.* FROM Credential c INNER JOIN PersonCredentials pc ON pc.Credential_ID = c.ID WHERE pc.Person_ID = @Person_ID AND c.Deleted = 0", "@Person_ID", person.ID).Rows
                 Select Credential.FromRow(row, person))
    End Sub

    ''' <summary>
    ''' Credentials removed since the list was read; the next save deletes them.
    ''' </summary>
    Friend ReadOnly Property Removed As New List(Of Credential)

    ''' <summary>
    ''' A new, unsaved credential; added to all of the person's sites when the user prefers that.
    ''' </summary>
    Public Function Create(type As Enums.CredentialType, cardFormat As CardFormat) As Credential
        Dim credential As New Credential() With {.Person = _person, .Type = type, .CardFormat = cardFormat}
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing AndAlso principal.Preferences.AutoEnrollCredToAllPersonsSites Then
            For Each settings As PersonSettingsBySite In _person.EnrolledSites
                credential.AddToSite(settings.Site)
            Next
        End If
        Add(credential)
        Return credential
    End Function

    Public Shadows Sub Remove(credential As Credential)
        If MyBase.Remove(credential) AndAlso Not credential.IsNew Then Removed.Add(credential)
    End Sub
End Class

''' <summary>
''' A credential's settings on one site (CredentialSettingsBySite, CredentialSiteGroups).
''' </summary>
Public Class CredentialSettingsBySite
    Public Property Credential As Credential
    Public Property Site As Site
    Public Property IsNew As Boolean = True
    Public Property IsTemporary As Boolean
    Public Property LimitedUses As Integer?
    Public Property OriginalLimitedUses As Integer
    Public Property TemporaryGroup As Group
    Public Property EnableDeadboltOverride As Boolean
    Public Property EnablePresent2DoorToggle As Boolean
    Public Property ValidFrom As Date?
    Public Property ValidTo As Date?

    Public Overrides Function ToString() As String
        Return Site.Name
    End Function

    Friend Shared Function LoadForCredential(credential As Credential) As List(Of CredentialSettingsBySite)
        Dim settings As New List(Of CredentialSettingsBySite)
        If credential.IsNew Then Return settings
        For Each row As DataRow In DAL.FillDataTable("SELECT cs.*, s.ID, s.Name FROM CredentialSettingsBySite cs INNER JOIN Site s ON s.ID = cs.Site_ID WHERE cs.Credential_ID = @Credential_ID AND cs.Deleted = 0 AND s.Deleted = 0", "@Credential_ID", credential.ID).Rows
            Dim site As Site = Site.FromRow(row)
            Dim temporaryGroupID As Guid? = DAL.Field(Of Guid?)(row, "TemporaryGroup_ID")
            settings.Add(New CredentialSettingsBySite() With {.Credential = credential, .Site = site, .IsNew = False, .IsTemporary = DAL.Field(Of Boolean)(row, "IsTemporary"),
                                                              .LimitedUses = DAL.Field(Of Integer?)(row, "LimitedUses"), .OriginalLimitedUses = DAL.Field(Of Integer)(row, "OriginalLimitedUses"),
                                                              .TemporaryGroup = If(temporaryGroupID.HasValue, site.Groups.FirstOrDefault(Function(g) g.ID = temporaryGroupID.Value), Nothing),
                                                              .EnableDeadboltOverride = DAL.Field(Of Boolean)(row, "EnableDeadboltOverride"), .EnablePresent2DoorToggle = DAL.Field(Of Boolean)(row, "EnablePresent2DoorToggle"),
                                                              .ValidFrom = DAL.Field(Of Date?)(row, "ValidFrom"), .ValidTo = DAL.Field(Of Date?)(row, "ValidTo")})
        Next
        Return settings
    End Function

    Public ReadOnly Property AssignedGroups As New GroupList(Function() If(Credential.IsNew, New List(Of Group),
        From row As DataRow In DAL.FillDataTable("SELECT g.* FROM CredentialSiteGroups csg INNER JOIN [Group] g ON g.ID = csg.Group_ID WHERE csg.Credential_ID = @Credential_ID AND csg.Site_ID = @Site_ID", "@Credential_ID", Credential.ID, "@Site_ID", Site.ID).Rows
        Select Group.FromRow(row)))

    ''' <summary>
    ''' Writes the settings (undeleting the row if it was there) and the assigned groups.
    ''' </summary>
    Friend Sub AppendSaveStatements(statements As List(Of Object()))
        Dim fields As Object() = {"@Credential_ID", Credential.ID, "@Site_ID", Site.ID, "@ValidFrom", If(ValidFrom.HasValue, CObj(ValidFrom.Value), Nothing), "@ValidTo", If(ValidTo.HasValue, CObj(ValidTo.Value), Nothing),
                                  "@LimitedUses", If(LimitedUses.HasValue, CObj(LimitedUses.Value), Nothing), "@OriginalLimitedUses", If(LimitedUses.HasValue AndAlso IsNew, CObj(LimitedUses.Value), OriginalLimitedUses),
                                  "@IsTemporary", IsTemporary, "@TemporaryGroup_ID", If(TemporaryGroup Is Nothing, Nothing, CObj(TemporaryGroup.ID)),
                                  "@EnableDeadboltOverride", EnableDeadboltOverride, "@EnablePresent2DoorToggle", EnablePresent2DoorToggle}
        statements.Add(New Object() {"IF EXISTS (SELECT 1 FROM CredentialSettingsBySite WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID) " &
                                     "UPDATE CredentialSettingsBySite SET ValidFrom = @ValidFrom, ValidTo = @ValidTo, LimitedUses = @LimitedUses, OriginalLimitedUses = @OriginalLimitedUses, IsTemporary = @IsTemporary, TemporaryGroup_ID = @TemporaryGroup_ID, EnableDeadboltOverride = @EnableDeadboltOverride, EnablePresent2DoorToggle = @EnablePresent2DoorToggle, Deleted = 0 WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID " &
                                     "ELSE INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, ValidFrom, ValidTo, LimitedUses, OriginalLimitedUses, IsTemporary, TemporaryGroup_ID, EnableDeadboltOverride, EnablePresent2DoorToggle) VALUES (@Credential_ID, @Site_ID, @ValidFrom, @ValidTo, @LimitedUses, @OriginalLimitedUses, @IsTemporary, @TemporaryGroup_ID, @EnableDeadboltOverride, @EnablePresent2DoorToggle)"}.Concat(fields).ToArray())
        statements.Add(New Object() {"DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID", "@Credential_ID", Credential.ID, "@Site_ID", Site.ID})
        For Each group As Group In AssignedGroups
            statements.Add(New Object() {"INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES (@Credential_ID, @Site_ID, @Group_ID)", "@Credential_ID", Credential.ID, "@Site_ID", Site.ID, "@Group_ID", group.ID})
        Next
        IsNew = False
    End Sub

    Public Sub SetTemporaryDateRange(validFrom As Date?, validTo As Date?)
        If validFrom.HasValue AndAlso validTo.HasValue AndAlso validTo.Value < validFrom.Value Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("DateRangeInvalid"))
        Me.ValidFrom = validFrom
        Me.ValidTo = validTo
    End Sub

    Public Function Validate(errors As List(Of ValvivioValidationError)) As Boolean
        Dim count As Integer = errors.Count
        If ValidFrom.HasValue AndAlso ValidTo.HasValue AndAlso ValidTo.Value < ValidFrom.Value Then errors.Add(New ValvivioValidationError(Me, Utils.GetResource("DateRangeInvalid"), NameOf(ValidFrom), NameOf(ValidTo)))
        Return errors.Count = count
    End Function

    ''' <summary>
    ''' Best-room assignments of a card on a site's E-Plex locks (BestDoorGroupName,
    ''' BestDoorName).
    ''' </summary>
    Public Shared Function GetAssignedBestRooms(cardNumber As Integer, cardFormat As CardFormat, site As Site) As DataTable
        Return DAL.FillDataTable("SELECT dg.Name AS BestDoorGroupName, e.Name AS BestDoorName FROM CredentialBestRooms br INNER JOIN EPlexDoor e ON e.ID = br.EPlexDoor_ID INNER JOIN DoorGroup dg ON dg.ID = e.DoorGroup_ID INNER JOIN Credential c ON c.ID = br.Credential_ID WHERE c.Number = @Number AND dg.Site_ID = @Site_ID",
                                 "@Number", cardNumber.ToString(), "@Site_ID", site.ID)
    End Function

    ''' <summary>
    ''' When the card was last encoded on the site, or Nothing.
    ''' </summary>
    Public Shared Function GetLastEncodedDate(cardNumber As String, siteID As Guid) As Date?
        Dim value As Object = DAL.ExecuteScalar("SELECT MAX(cs.LastEncoded) FROM CredentialSettingsBySite cs INNER JOIN Credential c ON c.ID = cs.Credential_ID WHERE c.Number = @Number AND cs.Site_ID = @Site_ID", "@Number", cardNumber, "@Site_ID", siteID)
        If value Is Nothing Then Return Nothing
        Return CDate(value)
    End Function

    Public Shared Function GetIssueCode(cardNumber As String, siteID As Guid) As Integer
        Dim value As Object = DAL.ExecuteScalar("SELECT MAX(cs.IssueCode) FROM CredentialSettingsBySite cs INNER JOIN Credential c ON c.ID = cs.Credential_ID WHERE c.Number = @Number AND cs.Site_ID = @Site_ID", "@Number", cardNumber, "@Site_ID", siteID)
        If value Is Nothing Then Return 0
        Return CInt(value)
    End Function
End Class

''' <summary>
''' A card format (CardFormat).
''' </summary>
Public Class CardFormat
    Inherits Base

    Public Property Name As String
    Public Property FormatType As Enums.CardFormatTypes
    Public Property FacilityCodeLength As Integer
    Public Property IssueCodeLength As Integer

    Friend Shared Function LoadAll() As IEnumerable(Of CardFormat)
        Return From row As DataRow In DAL.FillDataTable("SELECT * FROM CardFormat ORDER BY Name").Rows
               Select New CardFormat() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .FormatType = DAL.Field(Of Enums.CardFormatTypes)(row, "Type"),
                                             .FacilityCodeLength = DAL.Field(Of Integer)(row, "FacilityCodeLength"), .IssueCodeLength = DAL.Field(Of Integer)(row, "IssueCodeLength"), .IsNew = False}
    End Function
End Class

''' <summary>
''' An uploaded mobile BLE credential file (.kbmc): the credentials it offers.
''' </summary>
Public Class MobileBLECredentialFile
    Public ReadOnly Property Credentials As New List(Of MobileBLECredentialFile.Credential)

    ''' <summary>
    ''' One credential of the file.
    ''' </summary>
    Public Class Credential
        Public Property OemInfo As String
        Public Property RegistrationKey As String
        Public Property Exists As Boolean
    End Class

    ''' <summary>
    ''' Reads an uploaded file. Stand-in for the maker's encrypted format, which is not known here:
    ''' UTF-8 text, one credential a line, "OemInfo,RegistrationKey" (OemInfo "batch-number"); a
    ''' credential Exists when one of that number is stored (as ".batch-number") and not deleted.
    ''' A file without such a line is refused.
    ''' </summary>
    Public Shared Function DecryptMobileBLECredentialFile(content As Byte()) As MobileBLECredentialFile
        Dim file As New MobileBLECredentialFile()
        For Each line As String In New Text.UTF8Encoding(False, True).GetString(content).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim values As String() = line.Split(","c).Select(Function(value) value.Trim()).ToArray()
            If values.Length <> 2 OrElse values.Any(AddressOf String.IsNullOrEmpty) Then Continue For
            file.Credentials.Add(New Credential() With {.OemInfo = values(0), .RegistrationKey = values(1),
                                 .Exists = CInt(DAL.ExecuteScalar("SELECT COUNT(*) FROM Credential WHERE Number IN (@Number, @Stored) AND Deleted = 0", "@Number", values(0), "@Stored", "." & values(0))) > 0})
        Next
        If file.Credentials.Count = 0 Then Throw New IO.InvalidDataException("The mobile BLE credential file cannot be read.")
        Return file
    End Function
End Class
