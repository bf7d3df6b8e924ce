Imports System.Drawing.Imaging

''' <summary>
''' A person (Person): names, type, contact, optional fields, photos, credentials, site
''' enrolments and visits.
''' </summary>
Public Class Person
    Inherits Base
    Implements IDisposable

    ''' <summary>
    ''' Each of these five lists stays Nothing until its property is first read. Save and Refresh
    ''' rely on that: a list that was never loaded is left alone in the database, while a loaded one
    ''' is written back.
    ''' </summary>
    Private _credentials As CredentialList
    Private _photos As ValvivioImageList
    Private _enrolledSites As PersonSettingsBySiteList
    Private _commonFields As PersonOptionalFieldList
    Private _visits As VisitList

    Public Property GivenName As String
    Public Property MiddleName As String
    Public Property Surname As String
    Public Property Email As String
    Public Property Comment As String
    Public Property CustomUniqueIdentifier As String
    ''' <summary>
    ''' A new person starts active. FromRow overwrites this from the IsActive column.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property Accessibility As Boolean
    Public Property ADlink As Boolean
    Public Property Type As PersonType
    ''' <summary>
    ''' Save sets this to True after a successful commit. Nothing in this class ever sets it back to
    ''' False.
    ''' </summary>
    Public Property WasModified As Boolean

    ''' <summary>
    ''' Display name: given name, middle name and surname.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            ' Empty or Nothing parts are dropped before joining with single spaces. For example,
            ' "Ann", Nothing and "Lee" give "Ann Lee", and three empty parts give "".
            Return String.Join(" ", {GivenName, MiddleName, Surname}.Where(Function(part) Not String.IsNullOrEmpty(part)))
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Builds a stored person from a Person row, so IsNew is False and a later Save issues an
    ''' UPDATE. The type is looked up by ID in the cached ApplicationSettings.PersonTypes. An ID
    ''' that is not in that list leaves Type Nothing. A NULL or missing column gives the type's
    ''' default through DAL.Field.
    ''' </summary>
    Friend Shared Function FromRow(row As DataRow) As Person
        Dim typeID As Guid = DAL.Field(Of Guid)(row, "PersonType_ID")
        Return New Person() With {.ID = DAL.Field(Of Guid)(row, "ID"), .GivenName = DAL.Field(Of String)(row, "GivenName"), .MiddleName = DAL.Field(Of String)(row, "MiddleName"),
                                  .Surname = DAL.Field(Of String)(row, "Surname"), .Email = DAL.Field(Of String)(row, "Email"), .Comment = DAL.Field(Of String)(row, "Comment"),
                                  .CustomUniqueIdentifier = DAL.Field(Of String)(row, "CustomID"), .IsActive = DAL.Field(Of Boolean)(row, "IsActive"),
                                  .Accessibility = DAL.Field(Of Boolean)(row, "Accessibility"), .ADlink = DAL.Field(Of Boolean)(row, "ADlink"),
                                  .Type = ApplicationSettings.PersonTypes.FirstOrDefault(Function(t) t.ID = typeID), .IsNew = False}
    End Function

    ''' <summary>
    ''' Built on first read and kept until Refresh drops it. Save validates and writes credentials
    ''' only when this list exists.
    ''' </summary>
    Public ReadOnly Property Credentials As CredentialList
        Get
            If _credentials Is Nothing Then _credentials = New CredentialList(Me)
            Return _credentials
        End Get
    End Property

    ''' <summary>
    ''' The ValvivioImageList constructor reads the person's PersonImage rows, but only for a stored
    ''' person. A new person starts with an empty list.
    ''' </summary>
    Public ReadOnly Property Photos As ValvivioImageList
        Get
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            Return _photos
        End Get
    End Property

    ''' <summary>
    ''' The photo shown for the person: the first one.
    ''' </summary>
    Public Property DefaultPhoto As ValvivioImage
        Get
            ' Reading this loads the photos if needed. It returns the first photo flagged
            ' IsDefault, or Nothing when none is flagged.
            Return Photos.FirstOrDefault(Function(p) p.IsDefault)
        End Get
        Set(value As ValvivioImage)
            ' Photos are matched by reference, so only the given object keeps the flag. Passing
            ' Nothing, or a photo from another list, clears the flag on every photo.
            For Each photo As ValvivioImage In Photos
                photo.IsDefault = photo Is value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Holds the person's enrolments in non-deleted sites. Once loaded, Save replaces all of the
    ''' person's enrolment rows with this list.
    ''' </summary>
    Public ReadOnly Property EnrolledSites As PersonSettingsBySiteList
        Get
            If _enrolledSites Is Nothing Then _enrolledSites = New PersonSettingsBySiteList(Me)
            Return _enrolledSites
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing as the site makes the list hold the values of the common optional fields,
    ''' those with no site.
    ''' </summary>
    Public ReadOnly Property CommonFields As PersonOptionalFieldList
        Get
            If _commonFields Is Nothing Then _commonFields = New PersonOptionalFieldList(Me, Nothing)
            Return _commonFields
        End Get
    End Property

    ''' <summary>
    ''' Passing no principal and this person as owner makes VisitList read only the visits this
    ''' person owns. That read happens at once, in the constructor.
    ''' </summary>
    Public ReadOnly Property Visits As VisitList
        Get
            If _visits Is Nothing Then _visits = New VisitList(Nothing, Me)
            Return _visits
        End Get
    End Property

    Public Function HasSettingsForSite(site As Site) As Boolean
        ' Loads the enrolments if needed, then tests each one with Site's = operator.
        Return EnrolledSites.Any(Function(s) s.Site = site)
    End Function

    Public Sub EnrollInSite(site As Site)
        ' Sites the person already has are skipped. This keeps one enrolment per site, so Save
        ' inserts at most one row for each site.
        If Not HasSettingsForSite(site) Then EnrolledSites.Add(New PersonSettingsBySite() With {.Person = Me, .Site = site})
    End Sub

    Public Sub RemoveFromSite(site As Site)
        ' Removes every matching enrolment from memory only. The stored rows change on the next
        ' Save, which rewrites all enrolments.
        EnrolledSites.RemoveAll(Function(s) s.Site = site)
    End Sub

    Public Function ScheduleVisit() As Visit
        ' The visit arrives now, in local time, and is owned by this person. It reaches the
        ' database only through this person's Save or through Visit.Save.
        Dim visit As New Visit() With {.Owner = Me, .Arrival = Now}
        Visits.Add(visit)
        Return visit
    End Function

    ''' <summary>
    ''' Checks the rules of a person: given name and surname are required.
    ''' </summary>
    Public Function Validate(errors As List(Of ValvivioValidationError)) As Boolean
        ' The starting count is kept so the result reflects only the errors this call adds. Errors
        ' are appended rather than returned so that Save can gather the person's and the
        ' credentials' errors in one list.
        Dim count As Integer = errors.Count
        ' IsNullOrWhiteSpace makes a name made only of spaces count as missing.
        If String.IsNullOrWhiteSpace(GivenName) Then errors.Add(New ValvivioValidationError(Me, Utils.GetResource("RequiredGivenName"), NameOf(GivenName)))
        If String.IsNullOrWhiteSpace(Surname) Then errors.Add(New ValvivioValidationError(Me, Utils.GetResource("RequiredSurname"), NameOf(Surname)))
        Return errors.Count = count
    End Function

    ''' <summary>
    ''' Writes the person with the parts that were read or changed (site enrolments, optional
    ''' values, photos, credentials, new visits) in one transaction, then queues the card
    ''' packages of the changed credentials for the comms service.
    ''' </summary>
    Public Sub Save()
        Dim errors As New List(Of ValvivioValidationError)
        ' Validation runs before any database work. The person's errors and the errors of loaded
        ' credentials are collected together, so one exception reports every broken rule.
        Validate(errors)
        If _credentials IsNot Nothing Then
            For Each credential As Credential In _credentials
                credential.Validate(errors)
            Next
        End If
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)

        ' Each entry is SQL followed by name/value pairs in the form DAL.ExecuteInTransaction
        ' expects. All of them commit together or none do.
        Dim statements As New List(Of Object())
        ' The same pairs serve both the INSERT and the UPDATE. A Type of Nothing, or no signed-in
        ' principal for LastUpdateBy, is sent as NULL. LastUpdate is stored in UTC.
        Dim fields As Object() = {"@ID", ID, "@GivenName", GivenName, "@MiddleName", MiddleName, "@Surname", Surname, "@Email", Email, "@CustomID", CustomUniqueIdentifier,
                                  "@IsActive", IsActive, "@Accessibility", Accessibility, "@PersonType_ID", If(Type Is Nothing, Nothing, CObj(Type.ID)), "@Comment", Comment,
                                  "@LastUpdate", Date.UtcNow, "@LastUpdateBy", CurrentPrincipalID()}
        ' IsNew picks INSERT or UPDATE. An UPDATE whose row is gone changes zero rows, and nothing
        ' here checks for that.
        If IsNew Then
            statements.Add(New Object() {"INSERT INTO Person (ID, GivenName, MiddleName, Surname, Email, CustomID, IsActive, Accessibility, PersonType_ID, Comment, LastUpdate, LastUpdateBy) VALUES (@ID, @GivenName, @MiddleName, @Surname, @Email, @CustomID, @IsActive, @Accessibility, @PersonType_ID, @Comment, @LastUpdate, @LastUpdateBy)"}.Concat(fields).ToArray())
        Else
            statements.Add(New Object() {"UPDATE Person SET GivenName = @GivenName, MiddleName = @MiddleName, Surname = @Surname, Email = @Email, CustomID = @CustomID, IsActive = @IsActive, Accessibility = @Accessibility, PersonType_ID = @PersonType_ID, Comment = @Comment, LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE ID = @ID"}.Concat(fields).ToArray())
        End If

        If _enrolledSites IsNot Nothing Then
            ' The delete comes before the inserts, so the stored enrolments end up matching the
            ' loaded list exactly, including sites that were removed.
            statements.Add(New Object() {"DELETE FROM PersonSettingsBySite WHERE Person_ID = @ID", "@ID", ID})
            For Each settings As PersonSettingsBySite In _enrolledSites
                statements.Add(New Object() {"INSERT INTO PersonSettingsBySite (Person_ID, Site_ID, IntrusionUserNumber) VALUES (@ID, @Site_ID, @IntrusionUserNumber)",
                                             "@ID", ID, "@Site_ID", settings.Site.ID, "@IntrusionUserNumber", settings.IntrusionUser})
            Next
        End If

        ' Gathers the common values plus the site values of enrolments whose site fields were
        ' actually read. Site lists that were never opened are not rewritten.
        Dim optionalValues As New List(Of PersonOptionalField)
        If _commonFields IsNot Nothing Then optionalValues.AddRange(_commonFields)
        If _enrolledSites IsNot Nothing Then optionalValues.AddRange(_enrolledSites.Where(Function(s) s.SiteFieldsLoaded).SelectMany(Function(s) s.SiteFields))
        For Each value As PersonOptionalField In optionalValues
            ' Deleting and then inserting each field works as an upsert. The result is one row per
            ' person and field, whether or not a value was stored before.
            statements.Add(New Object() {"DELETE FROM PersonOptionalField WHERE Person_ID = @ID AND OptionalField_ID = @OptionalField_ID", "@ID", ID, "@OptionalField_ID", value.OptionalField.ID})
            statements.Add(New Object() {"INSERT INTO PersonOptionalField (Person_ID, OptionalField_ID, Value) VALUES (@ID, @OptionalField_ID, @Value)", "@ID", ID, "@OptionalField_ID", value.OptionalField.ID, "@Value", value.Value})
        Next
        ' Values removed from the lists since they were read are deleted after the upserts.
        If _commonFields IsNot Nothing Then statements.AddRange(_commonFields.RemovedStatements(ID))
        If _enrolledSites IsNot Nothing Then
            For Each settings As PersonSettingsBySite In _enrolledSites.Where(Function(s) s.SiteFieldsLoaded)
                statements.AddRange(settings.SiteFields.RemovedStatements(ID))
            Next
        End If

        If _photos IsNot Nothing Then
            ' Photos are replaced as a whole set. The type and extension enums are stored as their
            ' integer values.
            statements.Add(New Object() {"DELETE FROM PersonImage WHERE Person_ID = @ID", "@ID", ID})
            For Each photo As ValvivioImage In _photos
                statements.Add(New Object() {"INSERT INTO PersonImage (ID, Person_ID, Image, Type, Extension, IsDefault) VALUES (@ImageID, @ID, @Image, @Type, @Extension, @IsDefault)",
                                             "@ImageID", photo.ID, "@ID", ID, "@Image", photo.Image, "@Type", CInt(photo.Type), "@Extension", CInt(photo.Extension), "@IsDefault", photo.IsDefault})
            Next
        End If

        ' Each credential adds its own statements. Credentials in Removed add their delete
        ' statement to the same transaction.
        If _credentials IsNot Nothing Then
            For Each credential As Credential In _credentials
                credential.AppendSaveStatements(statements)
            Next
            For Each credential As Credential In _credentials.Removed
                statements.Add(credential.DeleteStatement())
            Next
        End If

        ' Only visits created since loading are written here. Changes to visits that already exist
        ' need Visit.Save.
        If _visits IsNot Nothing Then
            For Each visit As Visit In _visits.Where(Function(v) v.IsNew)
                visit.AppendSaveStatements(statements)
            Next
        End If

        ' If the transaction throws, none of the lines below run. IsNew, credential flags and the
        ' pending removals then keep their values.
        DAL.ExecuteInTransaction(statements)
        IsNew = False
        WasModified = True

        ' Packages are queued only after the commit. IsNew is read before it is cleared, so new
        ' credentials queue "N" and existing ones queue "U". Removed ones queue "D", and Removed
        ' is then emptied so the next Save does not delete them again.
        If _credentials IsNot Nothing Then
            For Each credential As Credential In _credentials
                credential.QueuePackages(If(credential.IsNew, "N", "U"))
                credential.IsNew = False
            Next
            For Each credential As Credential In _credentials.Removed
                credential.QueuePackages("D")
            Next
            _credentials.Removed.Clear()
        End If
        If _visits IsNot Nothing Then
            ' Every loaded visit is marked stored, so the next Save does not write it again.
            For Each visit As Visit In _visits
                visit.IsNew = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' The ID of the signed-in user, for LastUpdateBy.
    ''' </summary>
    Friend Shared Function CurrentPrincipalID() As Object
        ' Reads the principal of the current thread. Any other principal type, or no principal,
        ' gives Nothing, which is stored as NULL.
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Return If(principal Is Nothing, Nothing, CObj(principal.ID))
    End Function

    ''' <summary>
    ''' Drops unsaved changes by reading the person again.
    ''' </summary>
    Public Sub Refresh(force As Boolean)
        ' Nothing is stored for a new person. If the row has since vanished, the object is left as
        ' it is.
        If IsNew Then Return
        Dim table As DataTable = DAL.FillDataTable("SELECT * FROM Person WHERE ID = @ID", "@ID", ID)
        If table.Rows.Count = 0 Then Return
        ' Reads the stored row and copies its scalar values over the in-memory ones.
        Dim stored As Person = FromRow(table.Rows(0))
        GivenName = stored.GivenName
        MiddleName = stored.MiddleName
        Surname = stored.Surname
        Email = stored.Email
        Comment = stored.Comment
        CustomUniqueIdentifier = stored.CustomUniqueIdentifier
        IsActive = stored.IsActive
        Accessibility = stored.Accessibility
        ADlink = stored.ADlink
        Type = stored.Type
        ' Dropping the lazy lists throws away unsaved list edits and pending removals. The next
        ' access to each list reads it again from the database.
        _credentials = Nothing
        _photos = Nothing
        _enrolledSites = Nothing
        _commonFields = Nothing
        _visits = Nothing
    End Sub

    Public Sub RejectChanges()
        ' Same as Refresh: stored values are read again and every loaded list is dropped.
        Refresh(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Drops the photo list and its image bytes. A later read of Photos loads them again.
        _photos = Nothing
    End Sub
End Class

''' <summary>
''' A kind of person (PersonType); visitor types are limited to the visitor roles.
''' </summary>
Public Class PersonType
    Inherits Base

    Public Property Name As String
    Public Property IsVisitor As Boolean

    ''' <summary>
    ''' Reads every PersonType row, sorted by name, as stored objects.
    ''' </summary>
    Friend Shared Function LoadAll() As IEnumerable(Of PersonType)
        Return From row As DataRow In DAL.FillDataTable("SELECT ID, Name, IsVisitor FROM PersonType ORDER BY Name").Rows
               Select New PersonType() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .IsVisitor = DAL.Field(Of Boolean)(row, "IsVisitor"), .IsNew = False}
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary>
''' The people a user may see: those enrolled in at least one of the user's enrolled sites.
''' </summary>
Public Class PersonList
    Inherits List(Of Person)

    ''' <summary>
    ''' Nothing when the list was built by the attendee constructor. Create and Refresh then skip
    ''' their principal-dependent work.
    ''' </summary>
    Private ReadOnly _principal As ValvivioPrincipal

    Friend Sub New(principal As ValvivioPrincipal)
        _principal = principal
    End Sub

    ''' <summary>
    ''' Attendee list of a visit.
    ''' </summary>
    Friend Sub New(people As IEnumerable(Of Person))
        AddRange(people)
    End Sub

    ''' <summary>
    ''' A new, unsaved person; enrolled in the user's working sites when the user prefers that.
    ''' </summary>
    Public Function Create() As Person
        ' The new person gets the first cached person type, or Nothing when no types exist.
        Dim person As New Person() With {.Type = ApplicationSettings.PersonTypes.FirstOrDefault()}
        ' The person is enrolled in each of the principal's sites only when the preference is set.
        ' Otherwise the person has no enrolments until EnrollInSite is called.
        If _principal IsNot Nothing AndAlso _principal.Preferences.NewPersonAddedToAllSites Then
            For Each site As Site In _principal.Sites
                person.EnrollInSite(site)
            Next
        End If
        Return person
    End Function

    ''' <summary>
    ''' The person with that ID on one of the user's sites, or Nothing.
    ''' </summary>
    Public Function GetPerson(id As Guid) As Person
        ' People already in this list are returned from memory. A person read from the database is
        ' added, so repeated calls give the same object.
        Dim person As Person = FirstOrDefault(Function(p) p.ID = id)
        If person IsNot Nothing Then Return person
        ' A person can be seen when enrolled in a site the principal is linked to, or when
        ' enrolled in no site at all. Deleted people are not filtered out here.
        Dim table As DataTable = DAL.FillDataTable("SELECT p.* FROM Person p WHERE p.ID = @ID AND (EXISTS (SELECT 1 FROM PersonSettingsBySite ps INNER JOIN ValvivioPrincipalSites us ON us.Site_ID = ps.Site_ID WHERE ps.Person_ID = p.ID AND us.Principal_ID = @Principal_ID) OR NOT EXISTS (SELECT 1 FROM PersonSettingsBySite ps WHERE ps.Person_ID = p.ID))",
                                                   "@ID", id, "@Principal_ID", _principal.ID)
        If table.Rows.Count = 0 Then Return Nothing
        person = Person.FromRow(table.Rows(0))
        Add(person)
        Return person
    End Function

    ''' <summary>
    ''' People matching the criteria, sorted as they ask.
    ''' </summary>
    Public Function GetPeople(criteria As PersonSearchCriteria) As IEnumerable(Of Person)
        ' DISTINCT is needed because the joins give one row for each site a person shares with the
        ' principal.
        Dim sql As New Text.StringBuilder("SELECT DISTINCT p.* FROM Person p INNER JOIN PersonSettingsBySite ps ON ps.Person_ID = p.ID INNER JOIN Site s ON s.ID = ps.Site_ID INNER JOIN ValvivioPrincipalSites us ON us.Site_ID = ps.Site_ID WHERE us.Principal_ID = @Principal_ID")
        Dim parameters As New List(Of Object) From {"@Principal_ID", _principal.ID}
        ' Deleted people are left out unless the criteria ask for them.
        If Not criteria.IncludeDeletedPeople Then sql.Append(" AND p.Deleted = 0")
        If Not String.IsNullOrEmpty(criteria.Name) Then
            sql.Append(" AND (p.GivenName LIKE @Name OR p.Surname LIKE @Name)")
            ' The term is wrapped in % for a contains match. Any % or _ the user types also works
            ' as a LIKE wildcard.
            parameters.AddRange({"@Name", $"%{criteria.Name}%"})
        End If
        If Not String.IsNullOrEmpty(criteria.SiteName) Then
            sql.Append(" AND s.Name LIKE @SiteName")
            parameters.AddRange({"@SiteName", $"%{criteria.SiteName}%"})
        End If
        If criteria.WorkingSite IsNot Nothing Then
            sql.Append(" AND ps.Site_ID = @Site_ID")
            parameters.AddRange({"@Site_ID", criteria.WorkingSite.ID})
        End If
        If criteria.PersonType IsNot Nothing Then
            sql.Append(" AND p.PersonType_ID = @PersonType_ID")
            parameters.AddRange({"@PersonType_ID", criteria.PersonType.ID})
        End If
        If Not String.IsNullOrEmpty(criteria.CustomPersonIdentifier) Then
            sql.Append(" AND p.CustomID LIKE @CustomID")
            parameters.AddRange({"@CustomID", $"%{criteria.CustomPersonIdentifier}%"})
        End If
        ' Active or Inactive adds a filter on IsActive. Any, or no value, adds no filter.
        If criteria.AnyActiveType.HasValue AndAlso criteria.AnyActiveType.Value <> Enums.ActiveType.Any Then
            sql.Append(" AND p.IsActive = @IsActive")
            parameters.AddRange({"@IsActive", criteria.AnyActiveType.Value = Enums.ActiveType.Active})
        End If
        If Not String.IsNullOrEmpty(criteria.CardNumber) Then
            sql.Append(" AND EXISTS (SELECT 1 FROM PersonCredentials pc INNER JOIN Credential c ON c.ID = pc.Credential_ID WHERE pc.Person_ID = p.ID AND c.Number LIKE @CardNumber)")
            parameters.AddRange({"@CardNumber", $"%{criteria.CardNumber}%"})
        End If
        If Not String.IsNullOrEmpty(criteria.GroupName) Then
            sql.Append(" AND EXISTS (SELECT 1 FROM PersonCredentials pc INNER JOIN CredentialSiteGroups csg ON csg.Credential_ID = pc.Credential_ID INNER JOIN [Group] g ON g.ID = csg.Group_ID WHERE pc.Person_ID = p.ID AND g.Name LIKE @GroupName)")
            parameters.AddRange({"@GroupName", $"%{criteria.GroupName}%"})
        End If
        If Not String.IsNullOrEmpty(criteria.OptionalField) Then
            sql.Append(" AND EXISTS (SELECT 1 FROM PersonOptionalField pof WHERE pof.Person_ID = p.ID AND pof.Value LIKE @OptionalField)")
            parameters.AddRange({"@OptionalField", $"%{criteria.OptionalField}%"})
        End If
        ' Either bound may be given alone. A missing start becomes 1901-01-01 (Date.MinValue plus
        ' 1900 years) and a missing end becomes 9998-12-31 23:59:59.9999999. A person matches when
        ' any site setting of any of their credentials has ValidTo in that range.
        If criteria.ExpiryStartDate.HasValue OrElse criteria.ExpiryEndDate.HasValue Then
            sql.Append(" AND EXISTS (SELECT 1 FROM PersonCredentials pc INNER JOIN CredentialSettingsBySite cs ON cs.Credential_ID = pc.Credential_ID WHERE pc.Person_ID = p.ID AND cs.ValidTo >= @ExpiryStart AND cs.ValidTo <= @ExpiryEnd)")
            parameters.AddRange({"@ExpiryStart", If(criteria.ExpiryStartDate, Date.MinValue.AddYears(1900)), "@ExpiryEnd", If(criteria.ExpiryEndDate, Date.MaxValue.AddYears(-1))})
        End If
        ' Both visit conditions go inside one EXISTS, so a single visit must meet the status test
        ' and the today test at the same time.
        If criteria.VisitType.HasValue OrElse criteria.TodaysVisitsOnly Then
            sql.Append(" AND EXISTS (SELECT 1 FROM VisitAttendees va INNER JOIN Visit v ON v.ID = va.Visit_ID WHERE va.Person_ID = p.ID")
            If criteria.VisitType.HasValue Then
                sql.Append(" AND v.Status = @VisitStatus")
                parameters.AddRange({"@VisitStatus", CInt(criteria.VisitType.Value)})
            End If
            If criteria.TodaysVisitsOnly Then
                sql.Append(" AND v.Arrival >= @Today AND v.Arrival < @Tomorrow")
                ' Today is local midnight, so the half-open range covers exactly one calendar day.
                parameters.AddRange({"@Today", Today, "@Tomorrow", Today.AddDays(1)})
            End If
            sql.Append(")")
        End If

        ' Sorting happens in memory after the query. These people are not added to this list's
        ' cache.
        Dim people As List(Of Person) = (From row As DataRow In DAL.FillDataTable(sql.ToString(), parameters.ToArray()).Rows Select Person.FromRow(row)).ToList()
        ' Only "DESC", in any case, sorts descending. Any other value sorts ascending.
        Dim descending As Boolean = String.Equals(criteria.SortDirection, "DESC", StringComparison.OrdinalIgnoreCase)
        Dim key As Func(Of Person, String)
        ' An unknown SortOn falls back to surname. A person with no type sorts under "".
        Select Case criteria.SortOn
            Case "GivenName" : key = Function(p) p.GivenName
            Case "Type" : key = Function(p) If(p.Type Is Nothing, "", p.Type.Name)
            Case Else : key = Function(p) p.Surname
        End Select
        Return If(descending, people.OrderByDescending(key), people.OrderBy(key)).ToList()
    End Function

    ''' <summary>
    ''' Marks the person and the person's credentials deleted and queues the removal of those
    ''' credentials from the panels.
    ''' </summary>
    Public Sub Delete(person As Person)
        ' The credentials are copied into a new list before the deletes, so they can still be
        ' enumerated to queue their removals after the commit.
        Dim credentials As List(Of Credential) = person.Credentials.ToList()
        ' A soft delete: the person row stays, with Deleted and IsActive cleared in the same
        ' transaction as the credential deletes.
        Dim statements As New List(Of Object()) From {
            New Object() {"UPDATE Person SET Deleted = 1, IsActive = 0, LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE ID = @ID", "@LastUpdate", Date.UtcNow, "@LastUpdateBy", Person.CurrentPrincipalID(), "@ID", person.ID}}
        For Each credential As Credential In credentials
            statements.Add(credential.DeleteStatement())
        Next
        DAL.ExecuteInTransaction(statements)
        ' The "D" packages are queued only after the transaction commits.
        For Each credential As Credential In credentials
            credential.QueuePackages("D")
        Next
        ' Removes the object from this list's cache by reference.
        Remove(person)
    End Sub

    ''' <summary>
    ''' Forgets the people read so far, so the next GetPerson reads them again; with force, reads
    ''' every person the user may see.
    ''' </summary>
    Public Sub Refresh(force As Boolean)
        ' Attendee lists have no principal, so they are left as they are.
        If _principal Is Nothing Then Return
        Clear()
        ' With force, loads everyone enrolled in the principal's sites, deleted people included.
        ' People enrolled in no site are not loaded, though GetPerson can still return them.
        If force Then AddRange(GetPeople(New PersonSearchCriteria() With {.IncludeDeletedPeople = True}))
    End Sub
End Class

''' <summary>
''' What a person search looks for; the user's defaults are kept in the preferences.
''' </summary>
Public Class PersonSearchCriteria
    Public Property Name As String
    Public Property CardNumber As String
    Public Property GroupName As String
    Public Property OptionalField As String
    Public Property SiteName As String
    Public Property CustomPersonIdentifier As String
    Public Property WorkingSite As Site
    Public Property PersonType As PersonType
    Public Property IncludeDeletedPeople As Boolean
    Public Property AnyActiveType As Enums.ActiveType?
    Public Property VisitType As Enums.VisitStatus?
    Public Property TodaysVisitsOnly As Boolean
    Public Property ExpiryStartDate As Date?
    Public Property ExpiryEndDate As Date?
    ''' <summary>
    ''' These defaults sort a new search by surname, ascending.
    ''' </summary>
    Public Property SortOn As String = "Surname"
    Public Property SortDirection As String = "ASC"

    ''' <summary>
    ''' Preferences of the principal on the current thread, or Nothing when that is not a
    ''' ValvivioPrincipal.
    ''' </summary>
    Private Shared ReadOnly Property CurrentPreferences As UserPreferences
        Get
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            Return If(principal Is Nothing, Nothing, principal.Preferences)
        End Get
    End Property

    ''' <summary>
    ''' Takes the signed-in user's default search (plain defaults when nobody is signed in).
    ''' </summary>
    Public Sub SetToDefaultCriteria()
        Dim preferences As UserPreferences = CurrentPreferences
        ' CopyFrom assigns values, so object properties such as WorkingSite and PersonType end up
        ' shared with the stored defaults.
        CopyFrom(If(preferences Is Nothing, New PersonSearchCriteria(), preferences.DefaultPersonSearchCriteria))
    End Sub

    ''' <summary>
    ''' Makes this search the signed-in user's default (saved with the preferences).
    ''' </summary>
    Public Sub SetAsUserPreferences()
        Dim preferences As UserPreferences = CurrentPreferences
        If preferences Is Nothing Then Return
        ' A separate copy is stored so that later edits to this search do not change the saved
        ' default.
        Dim copy As New PersonSearchCriteria()
        copy.CopyFrom(Me)
        preferences.DefaultPersonSearchCriteria = copy
    End Sub

    ''' <summary>
    ''' Copies every property. A property added to this class must also be added here, or defaults
    ''' will lose it.
    ''' </summary>
    Private Sub CopyFrom(other As PersonSearchCriteria)
        Name = other.Name
        CardNumber = other.CardNumber
        GroupName = other.GroupName
        OptionalField = other.OptionalField
        SiteName = other.SiteName
        CustomPersonIdentifier = other.CustomPersonIdentifier
        WorkingSite = other.WorkingSite
        PersonType = other.PersonType
        IncludeDeletedPeople = other.IncludeDeletedPeople
        AnyActiveType = other.AnyActiveType
        VisitType = other.VisitType
        TodaysVisitsOnly = other.TodaysVisitsOnly
        ExpiryStartDate = other.ExpiryStartDate
        ExpiryEndDate = other.ExpiryEndDate
        SortOn = other.SortOn
        SortDirection = other.SortDirection
    End Sub
End Class

''' <summary>
''' An optional person field (OptionalField): common (no site) or belonging to one site.
''' </summary>
Public Class OptionalField
    Inherits Base

    Public Property Name As String
    Public Property SiteID As Guid?

    Private Shared Function FromRow(row As DataRow) As OptionalField
        ' SiteID is Nothing for a common field, because DAL.Field maps a NULL Site_ID to an empty
        ' Guid?.
        Return New OptionalField() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .SiteID = DAL.Field(Of Guid?)(row, "Site_ID"), .IsNew = False}
    End Function

    ''' <summary>
    ''' The fields of one site, or the common fields when siteID is Nothing.
    ''' </summary>
    Friend Shared Function Load(siteID As Guid?) As IEnumerable(Of OptionalField)
        ' Only non-deleted fields are returned, sorted by name, for the given site or for no site.
        If siteID.HasValue Then
            Return From row As DataRow In DAL.FillDataTable("SELECT * FROM OptionalField WHERE Site_ID = @Site_ID AND Deleted = 0 ORDER BY Name", "@Site_ID", siteID.Value).Rows Select FromRow(row)
        End If
        Return From row As DataRow In DAL.FillDataTable("SELECT * FROM OptionalField WHERE Site_ID IS NULL AND Deleted = 0 ORDER BY Name").Rows Select FromRow(row)
    End Function

    ''' <summary>
    ''' The non-deleted fields of every site together, sorted by name.
    ''' </summary>
    Friend Shared Function LoadSiteFields() As IEnumerable(Of OptionalField)
        Return From row As DataRow In DAL.FillDataTable("SELECT * FROM OptionalField WHERE Site_ID IS NOT NULL AND Deleted = 0 ORDER BY Name").Rows Select FromRow(row)
    End Function
End Class

''' <summary>
''' A person's value of an optional field (PersonOptionalField).
''' </summary>
Public Class PersonOptionalField
    Public Property Person As Person
    Public Property OptionalField As OptionalField
    ''' <summary>
    ''' Nothing for a value of a common field.
    ''' </summary>
    Public Property Site As Site
    Public Property Value As String
End Class

''' <summary>
''' A person's values of the common fields, or of one site's fields.
''' </summary>
Public Class PersonOptionalFieldList
    Inherits List(Of PersonOptionalField)

    Private ReadOnly _person As Person
    Private ReadOnly _site As Site

    ''' <summary>
    ''' Reads all of the person's values, then keeps only those whose field is in the chosen set.
    ''' The same query therefore fills the common list and each site list, and values of deleted or
    ''' unknown fields are dropped. A new person starts empty.
    ''' </summary>
    Friend Sub New(person As Person, site As Site)
        _person = person
        _site = site
        If person.IsNew Then Return
        Dim fields As IEnumerable(Of OptionalField) = If(site Is Nothing, ApplicationSettings.CommonOptionalFields, site.OptionalFields)
        For Each row As DataRow In DAL.FillDataTable("SELECT OptionalField_ID, Value FROM PersonOptionalField WHERE Person_ID = @Person_ID", "@Person_ID", person.ID).Rows
            ' The ID is read again from the row for each field compared, and the first field with
            ' a matching ID wins.
            Dim field As OptionalField = fields.FirstOrDefault(Function(f) f.ID = DAL.Field(Of Guid)(row, "OptionalField_ID"))
            If field IsNot Nothing Then Add(New PersonOptionalField() With {.Person = person, .Site = site, .OptionalField = field, .Value = DAL.Field(Of String)(row, "Value")})
        Next
    End Sub

    ''' <summary>
    ''' Values taken out of the list through Remove. Save turns them into deletes.
    ''' </summary>
    Private ReadOnly _removed As New List(Of PersonOptionalField)

    ''' <summary>
    ''' The new value has no text, so Save stores NULL unless Value is set first. Nothing here
    ''' checks whether the field already has a value.
    ''' </summary>
    Public Function Create(field As OptionalField) As PersonOptionalField
        Dim value As New PersonOptionalField() With {.Person = _person, .Site = _site, .OptionalField = field}
        Add(value)
        Return value
    End Function

    Public Shadows Sub Remove(value As PersonOptionalField)
        ' Only values that were really in the list are recorded, so a repeated Remove adds no
        ' second delete.
        If MyBase.Remove(value) Then _removed.Add(value)
    End Sub

    ''' <summary>
    ''' Deletes of the values removed since the list was read.
    ''' </summary>
    Friend Function RemovedStatements(personID As Guid) As IEnumerable(Of Object())
        ' A deferred query. It runs when Save adds its results, so it reflects removals made up to
        ' that moment.
        Return From value In _removed Select New Object() {"DELETE FROM PersonOptionalField WHERE Person_ID = @ID AND OptionalField_ID = @OptionalField_ID", "@ID", personID, "@OptionalField_ID", value.OptionalField.ID}
    End Function
End Class

''' <summary>
''' A person's enrolment in a site (PersonSettingsBySite).
''' </summary>
Public Class PersonSettingsBySite
    ''' <summary>
    ''' Stays Nothing until SiteFields is read. Save uses that to skip sites whose values were never
    ''' opened.
    ''' </summary>
    Private _siteFields As PersonOptionalFieldList

    Public Property Person As Person
    Public Property Site As Site
    Public Property IntrusionUser As Integer
    ''' <summary>
    ''' True for enrolments created in code. The list constructor sets it to False for rows read
    ''' from the database.
    ''' </summary>
    Public Property IsNew As Boolean = True

    Public ReadOnly Property SiteFields As PersonOptionalFieldList
        Get
            If _siteFields Is Nothing Then _siteFields = New PersonOptionalFieldList(Person, Site)
            Return _siteFields
        End Get
    End Property

    ''' <summary>
    ''' Lets Save write only the site value lists that were actually read.
    ''' </summary>
    Friend ReadOnly Property SiteFieldsLoaded As Boolean
        Get
            Return _siteFields IsNot Nothing
        End Get
    End Property
End Class

Public Class PersonSettingsBySiteList
    Inherits List(Of PersonSettingsBySite)

    ''' <summary>
    ''' A new person has no stored enrolments. Enrolments in deleted sites are skipped, and
    ''' Site.FromRow builds each site from the joined ID and Name columns.
    ''' </summary>
    Friend Sub New(person As Person)
        If person.IsNew Then Return
        For Each row As DataRow In DAL.FillDataTable("SELECT s.ID, s.Name, ps.IntrusionUserNumber FROM PersonSettingsBySite ps INNER JOIN Site s ON s.ID = ps.Site_ID WHERE ps.Person_ID = @Person_ID AND s.Deleted = 0", "@Person_ID", person.ID).Rows
            Add(New PersonSettingsBySite() With {.Person = person, .Site = Site.FromRow(row), .IntrusionUser = DAL.Field(Of Integer)(row, "IntrusionUserNumber"), .IsNew = False})
        Next
    End Sub
End Class

''' <summary>
''' A picture of a person (PersonImage).
''' </summary>
Public Class ValvivioImage
    Inherits Base

    Public Property Image As Byte()
    Public Property Type As Enums.ImageType
    Public Property Extension As Enums.ImageExtension
    Public Property IsDefault As Boolean

    ''' <summary>
    ''' HDP, JxR and WDP map to MemoryBmp. JPE, JPEG, JPG and any other value fall through to Jpeg.
    ''' </summary>
    Public Shared Function GetImageFormat(extension As Enums.ImageExtension) As ImageFormat
        Select Case extension
            Case Enums.ImageExtension.BMP : Return ImageFormat.Bmp
            Case Enums.ImageExtension.GIF : Return ImageFormat.Gif
            Case Enums.ImageExtension.ICO : Return ImageFormat.Icon
            Case Enums.ImageExtension.PNG : Return ImageFormat.Png
            Case Enums.ImageExtension.TIF, Enums.ImageExtension.TIFF : Return ImageFormat.Tiff
            Case Enums.ImageExtension.HDP, Enums.ImageExtension.JxR, Enums.ImageExtension.WDP : Return ImageFormat.MemoryBmp
            Case Else : Return ImageFormat.Jpeg
        End Select
    End Function
End Class

Public Class ValvivioImageList
    Inherits List(Of ValvivioImage)

    Friend Sub New(person As Person)
        If person.IsNew Then Return
        ' Sorting by IsDefault descending puts the default photos first.
        For Each row As DataRow In DAL.FillDataTable("SELECT ID, Image, Type, Extension, IsDefault FROM PersonImage WHERE Person_ID = @Person_ID ORDER BY IsDefault DESC", "@Person_ID", person.ID).Rows
            Add(New ValvivioImage() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Image = DAL.Field(Of Byte())(row, "Image"), .Type = DAL.Field(Of Enums.ImageType)(row, "Type"),
                                          .Extension = DAL.Field(Of Enums.ImageExtension)(row, "Extension"), .IsDefault = DAL.Field(Of Boolean)(row, "IsDefault"), .IsNew = False})
        Next
    End Sub

    Public Function Create(image As Byte(), type As Enums.ImageType, extension As Enums.ImageExtension, isDefault As Boolean) As ValvivioImage
        ' The first photo added to an empty list always becomes the default. A new default first
        ' clears the flag on every existing photo, so only one photo is flagged.
        Dim photo As New ValvivioImage() With {.Image = image, .Type = type, .Extension = extension, .IsDefault = isDefault OrElse Count = 0}
        If photo.IsDefault Then ForEach(Sub(p) p.IsDefault = False)
        Add(photo)
        Return photo
    End Function
End Class

''' <summary>
''' A visit a person hosts (Visit, VisitAttendees).
''' </summary>
Public Class Visit
    Inherits Base

    ''' <summary>
    ''' Stays Nothing until Attendees is read. AppendSaveStatements rewrites attendees only when
    ''' this list exists.
    ''' </summary>
    Private _attendees As PersonList

    Public Property Owner As Person
    Public Property Arrival As Date
    Public Property Departure As Date?
    Public Property Comment As String
    Public Property Status As Enums.VisitStatus

    Public ReadOnly Property Attendees As PersonList
        Get
            If _attendees Is Nothing Then
                ' A new visit starts with an empty list. A stored visit reads its attendees as
                ' fresh Person objects, separate from any user's PersonList cache. The list has no
                ' principal.
                _attendees = New PersonList(If(IsNew, New List(Of Person),
                    From row As DataRow In DAL.FillDataTable("SELECT p.* FROM VisitAttendees va INNER JOIN Person p ON p.ID = va.Person_ID WHERE va.Visit_ID = @Visit_ID", "@Visit_ID", ID).Rows Select Person.FromRow(row)))
            End If
            Return _attendees
        End Get
    End Property

    ''' <summary>
    ''' The owner is passed in rather than read from the row, so every visit in a list shares one
    ''' Person object.
    ''' </summary>
    Friend Shared Function FromRow(row As DataRow, owner As Person) As Visit
        Return New Visit() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Owner = owner, .Arrival = DAL.Field(Of Date)(row, "Arrival"), .Departure = DAL.Field(Of Date?)(row, "Departure"),
                                 .Comment = DAL.Field(Of String)(row, "Comment"), .Status = DAL.Field(Of Enums.VisitStatus)(row, "Status"), .IsNew = False}
    End Function

    Public Function Validate(errors As List(Of ValvivioValidationError)) As Boolean
        Dim count As Integer = errors.Count
        ' A departure equal to the arrival is allowed. Only an earlier departure is an error.
        If Departure.HasValue AndAlso Departure.Value < Arrival Then errors.Add(New ValvivioValidationError(Me, Utils.GetResource("DateRangeInvalid"), NameOf(Departure)))
        Return errors.Count = count
    End Function

    ''' <summary>
    ''' Validates, then writes this visit alone in its own transaction.
    ''' </summary>
    Public Sub Save(principal As ValvivioPrincipal)
        Dim errors As New List(Of ValvivioValidationError)
        If Not Validate(errors) Then Throw New ValvivioValidationException(errors)
        Dim statements As New List(Of Object())
        AppendSaveStatements(statements)
        DAL.ExecuteInTransaction(statements)
        IsNew = False
    End Sub

    Friend Sub AppendSaveStatements(statements As List(Of Object()))
        ' Deleting and then inserting by ID works as an upsert for both new and stored visits. A
        ' missing Departure is stored as NULL and Status as its integer value.
        statements.Add(New Object() {"DELETE FROM Visit WHERE ID = @ID", "@ID", ID})
        statements.Add(New Object() {"INSERT INTO Visit (ID, Owner_ID, Arrival, Departure, Comment, Status) VALUES (@ID, @Owner_ID, @Arrival, @Departure, @Comment, @Status)",
                                     "@ID", ID, "@Owner_ID", Owner.ID, "@Arrival", Arrival, "@Departure", If(Departure.HasValue, CObj(Departure.Value), Nothing), "@Comment", Comment, "@Status", CInt(Status)})
        If _attendees IsNot Nothing Then
            ' Attendees are replaced as a whole set, and only when the list was loaded.
            statements.Add(New Object() {"DELETE FROM VisitAttendees WHERE Visit_ID = @ID", "@ID", ID})
            For Each attendee As Person In _attendees
                statements.Add(New Object() {"INSERT INTO VisitAttendees (Visit_ID, Person_ID) VALUES (@ID, @Person_ID)", "@ID", ID, "@Person_ID", attendee.ID})
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tells the host (the visit's owner) by e-mail that the visit's status changed.
    ''' </summary>
    Public Sub SendNotificationEmail()
        ' Nothing is sent when there is no owner or the owner has no e-mail address.
        If Owner Is Nothing OrElse String.IsNullOrEmpty(Owner.Email) Then Return
        Dim attendeeNames As String = String.Join(", ", Attendees.Select(Function(p) p.Name))
        ' Reading Attendees may query the database. In the body format, {0} is the owner's name,
        ' {1} the arrival, {2} the status name, {3} the comma-separated attendees and {4} the
        ' comment.
        ApplicationSettings.SMTP.SendEmail({Owner.Email}, String.Format(Utils.GetResource("VisitNotificationSubject"), Status),
                                           String.Format(Utils.GetResource("VisitNotificationBody"), Owner.Name, Arrival, Status, attendeeNames, Comment), Nothing, False)
    End Sub

    Public Sub Refresh(force As Boolean)
        ' Only the attendees are dropped, so they are read again on next access. Scalar values are
        ' not reread.
        _attendees = Nothing
    End Sub

    Public Sub RejectChanges()
        _attendees = Nothing
    End Sub
End Class

''' <summary>
''' Visits of one person, or all visits on a user's sites.
''' </summary>
Public Class VisitList
    Inherits List(Of Visit)

    Private ReadOnly _principal As ValvivioPrincipal
    Private ReadOnly _owner As Person

    Friend Sub New(principal As ValvivioPrincipal, owner As Person)
        _principal = principal
        _owner = owner
        ' The list is filled immediately on construction.
        Refresh(True)
    End Sub

    Public Sub Refresh(force As Boolean)
        Clear()
        If _owner IsNot Nothing Then
            ' A new owner has nothing stored, so the list stays empty.
            If _owner.IsNew Then Return
            AddRange(From row As DataRow In DAL.FillDataTable("SELECT * FROM Visit WHERE Owner_ID = @Owner_ID ORDER BY Arrival", "@Owner_ID", _owner.ID).Rows Select Visit.FromRow(row, _owner))
        Else
            ' Loads every visit whose owner is enrolled in one of the principal's sites, sorted by
            ' arrival.
            For Each row As DataRow In DAL.FillDataTable("SELECT v.* FROM Visit v WHERE EXISTS (SELECT 1 FROM PersonSettingsBySite ps INNER JOIN ValvivioPrincipalSites us ON us.Site_ID = ps.Site_ID WHERE ps.Person_ID = v.Owner_ID AND us.Principal_ID = @Principal_ID) ORDER BY v.Arrival", "@Principal_ID", _principal.ID).Rows
                ' The owner is resolved through the principal's PersonList, so visits of the same
                ' owner share that cached object.
                Add(Visit.FromRow(row, _principal.People.GetPerson(DAL.Field(Of Guid)(row, "Owner_ID"))))
            Next
        End If
    End Sub
End Class
