Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography

''' <summary>
''' A signed-in user of a client program: identity, roles (permission names), the sites the user
''' is enrolled in and works on, preferences and the SoftwareConnections row that holds the seat.
''' Users are the ValvivioPrincipal rows; roles are ValvivioPrincipalRoles, sites
''' ValvivioPrincipalSites.
''' </summary>
Public Class ValvivioPrincipal
    Implements IPrincipal, IDisposable

    Private ReadOnly _identity As ValvivioIdentity
    Private ReadOnly _roles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _enrolledSites As SiteList
    Private _sites As WorkingSiteList
    Private _people As PersonList
    Private _visits As VisitList
    Private _preferences As UserPreferences
    Private _disposed As Boolean

    Public ReadOnly Property ID As Guid
    Public ReadOnly Property SessionID As Guid = Guid.NewGuid()
    Public ReadOnly Property SoftwareConnection As SoftwareConnection

    Private Sub New(id As Guid, identity As ValvivioIdentity, address As IPAddress)
        Me.ID = id
        _identity = identity
        SoftwareConnection = New SoftwareConnection(id, identity.Name, If(address Is Nothing, "", address.ToString()))
        LoadRoles()
    End Sub

#Region "Sign in"

    ''' <summary>
    ''' Checks the user name and password, the failed-attempt limit and the web client seats, then
    ''' signs the user in. Returns Nothing for an unknown user or a wrong password. A user whose
    ''' password must be reset gets a principal that is not authenticated until the password is
    ''' changed.
    ''' </summary>
    Public Shared Function Login(userName As String, password As String, address As IPAddress) As IPrincipal
        Dim row As DataRow = FindPrincipalRow(userName)
        If row Is Nothing OrElse Not CheckPassword(row, password) Then Return Nothing

        Dim principalID As Guid = DAL.Field(Of Guid)(row, "ID")
        Dim seats As Integer = SoftwareRegistration.LicensedSeats(Enums.LicenseType.kWebClient)
        Dim otherConnections As Integer = SoftwareConnection.CountActiveConnections(principalID)
        If otherConnections >= seats Then Throw New NoLicensesAvailableException(Utils.GetResource("NoLicensesAvailable"))

        Return SignIn(row, address)
    End Function

    ''' <summary>
    ''' Builds the principal of a user whose password and seat have been checked, and takes the
    ''' seat in SoftwareConnections.
    ''' </summary>
    Friend Shared Function SignIn(row As DataRow, address As IPAddress) As ValvivioPrincipal
        Dim identity As New ValvivioIdentity(DAL.Field(Of Guid)(row, "ID"), DAL.Field(Of String)(row, "UserName"), DAL.Field(Of Boolean)(row, "RequiresPasswordReset"))
        Dim principal As New ValvivioPrincipal(identity.PrincipalID, identity, address)
        principal.SoftwareConnection.Open()
        Return principal
    End Function

    ''' <summary>
    ''' Changes the password of a user after checking the current one; clears a forced reset.
    ''' </summary>
    Public Shared Sub ChangeLoggedInUserPassword(userName As String, password As String, newPassword As String, address As IPAddress)
        Dim row As DataRow = FindPrincipalRow(userName)
        If row Is Nothing OrElse Not CheckPassword(row, password) Then Throw New ValidationException(Utils.GetResource("UserNameOrPasswordIncorrect"))
        If String.IsNullOrEmpty(newPassword) OrElse newPassword.Length > 225 OrElse newPassword = password Then Throw New ValidationException(Utils.GetResource("NewPasswordInvalid"))

        Dim salt As String = NewSalt()
        DAL.ExecuteNonQuery("UPDATE ValvivioPrincipal SET PasswordHash = @PasswordHash, PasswordSalt = @PasswordSalt, RequiresPasswordReset = 0, LastUpdate = @LastUpdate WHERE ID = @ID",
                            "@PasswordHash", HashPassword(newPassword, salt), "@PasswordSalt", salt, "@LastUpdate", Date.UtcNow, "@ID", DAL.Field(Of Guid)(row, "ID"))
    End Sub

    Friend Shared Function FindPrincipalRow(userName As String) As DataRow
        If String.IsNullOrEmpty(userName) Then Return Nothing
        Dim table As DataTable = DAL.FillDataTable("SELECT * FROM ValvivioPrincipal WHERE UserName = @UserName AND Deleted = 0 AND IsActive = 1", "@UserName", userName)
        If table.Rows.Count = 0 Then Return Nothing
        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' Compares the password with the stored hash and keeps the failed-attempt count: a wrong
    ''' password adds one, a right one clears it. Once the count reaches the allowed maximum
    ''' (ApplicationSettings.MaximumFailedLoginAttempts, 0 = no limit) the account is refused.
    ''' </summary>
    Private Shared Function CheckPassword(row As DataRow, password As String) As Boolean
        Dim principalID As Guid = DAL.Field(Of Guid)(row, "ID")
        Dim maximumAttempts As Integer = ApplicationSettings.AppSettings.MaximumFailedLoginAttempts
        Dim failedAttempts As Integer = DAL.Field(Of Integer)(row, "FailedLoginAttempts")
        If maximumAttempts > 0 AndAlso failedAttempts >= maximumAttempts Then Throw New FailedLoginAttemptsExceededException(Utils.GetResource("FailedLoginAttemptsExceeded"))

        If HashPassword(If(password, ""), DAL.Field(Of String)(row, "PasswordSalt")) <> DAL.Field(Of String)(row, "PasswordHash") Then
            DAL.ExecuteNonQuery("UPDATE ValvivioPrincipal SET FailedLoginAttempts = FailedLoginAttempts + 1 WHERE ID = @ID", "@ID", principalID)
            If maximumAttempts > 0 AndAlso failedAttempts + 1 >= maximumAttempts Then Throw New FailedLoginAttemptsExceededException(Utils.GetResource("FailedLoginAttemptsExceeded"))
            Return False
        End If

        If failedAttempts > 0 Then DAL.ExecuteNonQuery("UPDATE ValvivioPrincipal SET FailedLoginAttempts = 0 WHERE ID = @ID", "@ID", principalID)
        Return True
    End Function

    Private Shared Function NewSalt() As String
        Dim salt(15) As Byte
        Using generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            generator.GetBytes(salt)
        End Using
        Return Convert.ToBase64String(salt)
    End Function

    ''' <summary>
    ''' PBKDF2 (10000 rounds) of the password with the stored salt, as Base64.
    ''' </summary>
    Friend Shared Function HashPassword(password As String, salt As String) As String
        If String.IsNullOrEmpty(salt) Then Return Nothing
        Using derive As New Rfc2898DeriveBytes(password, Convert.FromBase64String(salt), 10000)
            Return Convert.ToBase64String(derive.GetBytes(32))
        End Using
    End Function

#End Region

    Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
        Get
            Return _identity
        End Get
    End Property

    Public Function IsInRole(role As String) As Boolean Implements IPrincipal.IsInRole
        Return _roles.Contains(role)
    End Function

    Private Sub LoadRoles()
        _roles.Clear()
        For Each row As DataRow In DAL.FillDataTable("SELECT RoleName FROM ValvivioPrincipalRoles WHERE Principal_ID = @ID", "@ID", ID).Rows
            _roles.Add(DAL.Field(Of String)(row, "RoleName"))
        Next
    End Sub

    ''' <summary>
    ''' Sites the user is enrolled in.
    ''' </summary>
    Public ReadOnly Property EnrolledSites As SiteList
        Get
            If _enrolledSites Is Nothing Then _enrolledSites = New SiteList(ID)
            Return _enrolledSites
        End Get
    End Property

    ''' <summary>
    ''' Sites the user is working on now: the preferred sites at sign-in, or every enrolled site
    ''' when none is preferred.
    ''' </summary>
    Public ReadOnly Property Sites As WorkingSiteList
        Get
            If _sites Is Nothing Then
                _sites = New WorkingSiteList()
                Dim preferred As List(Of Site) = (From s As Site In EnrolledSites Where Preferences.PreferredSites.Any(Function(p) p.ID = s.ID)).ToList()
                _sites.Reset(If(preferred.Count > 0, preferred, EnrolledSites.ToList()))
            End If
            Return _sites
        End Get
    End Property

    Public ReadOnly Property Preferences As UserPreferences
        Get
            If _preferences Is Nothing Then _preferences = New UserPreferences(Me)
            Return _preferences
        End Get
    End Property

    ''' <summary>
    ''' People on the user's enrolled sites.
    ''' </summary>
    Public ReadOnly Property People As PersonList
        Get
            If _people Is Nothing Then _people = New PersonList(Me)
            Return _people
        End Get
    End Property

    Public ReadOnly Property Visits As VisitList
        Get
            If _visits Is Nothing Then _visits = New VisitList(Me, Nothing)
            Return _visits
        End Get
    End Property

    ''' <summary>
    ''' Reloads roles and enrolled sites; working sites no longer enrolled are dropped.
    ''' </summary>
    Public Sub Refresh(force As Boolean)
        LoadRoles()
        EnrolledSites.Refresh(force)
        Dim stillEnrolled As List(Of Site) = (From s As Site In EnrolledSites Where Sites.Any(Function(w) w.ID = s.ID)).ToList()
        If stillEnrolled.Count <> Sites.Count Then Sites.Reset(stillEnrolled)
    End Sub

    ''' <summary>
    ''' Reloads the common optional fields and those of each enrolled site.
    ''' </summary>
    Public Sub RefreshOptionalFields()
        ApplicationSettings.CommonOptionalFields.Refresh(True)
        ApplicationSettings.SiteOptionalFields.Refresh(True)
        For Each s As Site In EnrolledSites
            s.OptionalFields.Refresh(True)
        Next
    End Sub

    ''' <summary>
    ''' Signs out: gives up the SoftwareConnections seat.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        Try
            SoftwareConnection.Close()
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString())
        End Try
    End Sub
End Class

''' <summary>
''' Identity of a ValvivioPrincipal. While the password must be reset the identity is not
''' authenticated; the stored flag is read again until the password has been changed.
''' </summary>
Public Class ValvivioIdentity
    Implements IIdentity

    Private _requiresPasswordReset As Boolean

    Public ReadOnly Property PrincipalID As Guid
    Public ReadOnly Property Name As String Implements IIdentity.Name

    Friend Sub New(principalID As Guid, name As String, requiresPasswordReset As Boolean)
        Me.PrincipalID = principalID
        Me.Name = name
        _requiresPasswordReset = requiresPasswordReset
    End Sub

    Public ReadOnly Property RequiresPasswordReset As Boolean
        Get
            If _requiresPasswordReset Then
                _requiresPasswordReset = CBool(If(DAL.ExecuteScalar("SELECT RequiresPasswordReset FROM ValvivioPrincipal WHERE ID = @ID", "@ID", PrincipalID), False))
            End If
            Return _requiresPasswordReset
        End Get
    End Property

    Public ReadOnly Property AuthenticationType As String Implements IIdentity.AuthenticationType
        Get
            Return "Valvivio"
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated As Boolean Implements IIdentity.IsAuthenticated
        Get
            Return Not RequiresPasswordReset
        End Get
    End Property
End Class

''' <summary>
''' The SoftwareConnections row of one signed-in client (the table the comms service writes for
''' itself too): PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn,
''' SoftwareVersion. LastSeen is kept as UTC "yyyy-MM-dd HH:mm:ss" text, as the comms service
''' writes it.
''' </summary>
Public Class SoftwareConnection
    Private Const LastSeenFormat As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' A connection not seen for this long no longer holds a seat.
    ''' </summary>
    Private Const ConnectionTimeoutMinutes As Integer = 20

    Private ReadOnly _principalID As Guid
    Private ReadOnly _principalName As String
    Private ReadOnly _machineName As String

    Public Property LastSeen As Date

    Friend Sub New(principalID As Guid, principalName As String, machineName As String)
        _principalID = principalID
        _principalName = principalName
        _machineName = machineName
    End Sub

    ''' <summary>
    ''' Connections of other users of this program seen within the timeout.
    ''' </summary>
    Friend Shared Function CountActiveConnections(exceptPrincipalID As Guid) As Integer
        Dim since As String = Format(Date.UtcNow.AddMinutes(-ConnectionTimeoutMinutes), LastSeenFormat)
        Return CInt(DAL.ExecuteScalar("SELECT COUNT(*) FROM SoftwareConnections WHERE SoftwareName = @SoftwareName AND PrincipalID <> @PrincipalID AND LastSeen > @Since",
                                      "@SoftwareName", ApplicationSettings.ApplicationName, "@PrincipalID", exceptPrincipalID, "@Since", since))
    End Function

    ''' <summary>
    ''' Takes the seat: a connection of the same user of this program on another machine is
    ''' replaced, so that one stops at its next update.
    ''' </summary>
    Friend Sub Open()
        Dim now As String = Format(Date.UtcNow, LastSeenFormat)
        DAL.ExecuteInTransaction({
            New Object() {"DELETE FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND SoftwareName = @SoftwareName",
                          "@PrincipalID", _principalID, "@SoftwareName", ApplicationSettings.ApplicationName},
            New Object() {"INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion) VALUES (@PrincipalID, @MachineName, @SoftwareName, @PrincipalName, @LastSeen, @LastSeen, @SoftwareVersion)",
                          "@PrincipalID", _principalID, "@MachineName", _machineName, "@SoftwareName", ApplicationSettings.ApplicationName,
                          "@PrincipalName", _principalName, "@LastSeen", now, "@SoftwareVersion", ApplicationSettings.ApplicationVersion}})
        LastSeen = Date.Now
    End Sub

    ''' <summary>
    ''' Moves LastSeen on. False when the row is gone: the user signed in on another machine or
    ''' the seat was taken away.
    ''' </summary>
    Public Function UpdateConnection() As Boolean
        Dim updated As Integer = DAL.ExecuteNonQuery("UPDATE SoftwareConnections SET LastSeen = @LastSeen WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName",
                                                     "@LastSeen", Format(Date.UtcNow, LastSeenFormat), "@PrincipalID", _principalID, "@MachineName", _machineName, "@SoftwareName", ApplicationSettings.ApplicationName)
        If updated = 0 Then Return False
        LastSeen = Date.Now
        Return True
    End Function

    Friend Sub Close()
        DAL.ExecuteNonQuery("DELETE FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName",
                            "@PrincipalID", _principalID, "@MachineName", _machineName, "@SoftwareName", ApplicationSettings.ApplicationName)
    End Sub
End Class

''' <summary>
''' The sites a user is enrolled in (ValvivioPrincipalSites).
''' </summary>
Public Class SiteList
    Inherits BusinessObjectList(Of Site)

    Public Sub New(principalID As Guid)
        MyBase.New(Function() Site.LoadForPrincipal(principalID))
    End Sub
End Class

''' <summary>
''' The sites a user works on now, a subset of the enrolled sites.
''' </summary>
Public Class WorkingSiteList
    Inherits List(Of Site)

    Public Sub Reset(sites As List(Of Site))
        Clear()
        AddRange(sites)
    End Sub
End Class

''' <summary>
''' A user's preferences (ValvivioPrincipalPreferences and ValvivioPrincipalPreferredSites):
''' language, theme, enrolment defaults, preferred sites and the default person search.
''' </summary>
Public Class UserPreferences
    Private ReadOnly _principal As ValvivioPrincipal

    Public Property PreferredCulture As CultureInfo = CultureInfo.GetCultureInfo("en")
    Public Property Theme As String = "DefaultColoursDictionary"
    Public Property NewPersonAddedToAllSites As Boolean
    Public Property AutoEnrollCredToAllPersonsSites As Boolean
    Public ReadOnly Property PreferredSites As New List(Of Site)
    ''' <summary>
    ''' The person search a new search starts from.
    ''' </summary>
    Public Property DefaultPersonSearchCriteria As New PersonSearchCriteria()

    Friend Sub New(principal As ValvivioPrincipal)
        _principal = principal
        Refresh()
    End Sub

    ''' <summary>
    ''' Loads the stored preferences; a user without a row gets the defaults.
    ''' </summary>
    Public Sub Refresh()
        Dim table As DataTable = DAL.FillDataTable("SELECT * FROM ValvivioPrincipalPreferences WHERE Principal_ID = @ID", "@ID", _principal.ID)
        Dim row As DataRow = If(table.Rows.Count > 0, table.Rows(0), table.NewRow())
        PreferredCulture = CultureInfo.GetCultureInfo(If(DAL.Field(Of String)(row, "PreferredCulture"), "en"))
        Theme = If(DAL.Field(Of String)(row, "Theme"), "DefaultColoursDictionary")
        NewPersonAddedToAllSites = DAL.Field(Of Boolean)(row, "NewPersonAddedToAllSites")
        AutoEnrollCredToAllPersonsSites = DAL.Field(Of Boolean)(row, "AutoEnrollCredToAllPersonsSites")

        DefaultPersonSearchCriteria = New PersonSearchCriteria() With {
            .IncludeDeletedPeople = DAL.Field(Of Boolean)(row, "SearchIncludeDeletedPeople"),
            .AnyActiveType = DAL.Field(Of Enums.ActiveType?)(row, "SearchActiveType"),
            .VisitType = DAL.Field(Of Enums.VisitStatus?)(row, "SearchVisitType"),
            .TodaysVisitsOnly = DAL.Field(Of Boolean)(row, "SearchTodaysVisitsOnly"),
            .SortOn = If(DAL.Field(Of String)(row, "SearchSortOn"), "Surname"),
            .SortDirection = If(DAL.Field(Of String)(row, "SearchSortDirection"), "ASC")}
        Dim personTypeID As Guid? = DAL.Field(Of Guid?)(row, "SearchPersonType_ID")
        If personTypeID.HasValue Then DefaultPersonSearchCriteria.PersonType = ApplicationSettings.PersonTypes.FirstOrDefault(Function(t) t.ID = personTypeID.Value)
        Dim siteID As Guid? = DAL.Field(Of Guid?)(row, "SearchSite_ID")
        If siteID.HasValue Then DefaultPersonSearchCriteria.WorkingSite = _principal.EnrolledSites.FirstOrDefault(Function(s) s.ID = siteID.Value)

        PreferredSites.Clear()
        For Each siteRow As DataRow In DAL.FillDataTable("SELECT Site_ID FROM ValvivioPrincipalPreferredSites WHERE Principal_ID = @ID ORDER BY SortOrder", "@ID", _principal.ID).Rows
            Dim preferredID As Guid = DAL.Field(Of Guid)(siteRow, "Site_ID")
            Dim preferred As Site = _principal.EnrolledSites.FirstOrDefault(Function(s) s.ID = preferredID)
            If preferred IsNot Nothing Then PreferredSites.Add(preferred)
        Next
    End Sub

    ''' <summary>
    ''' Drops unsaved changes by reloading the stored preferences.
    ''' </summary>
    Public Sub RejectChanges()
        Refresh()
    End Sub

    Public Sub SavePreferences()
        Dim criteria As PersonSearchCriteria = DefaultPersonSearchCriteria
        Dim statements As New List(Of Object()) From {
            New Object() {"DELETE FROM ValvivioPrincipalPreferences WHERE Principal_ID = @ID", "@ID", _principal.ID},
            New Object() {"INSERT INTO ValvivioPrincipalPreferences (Principal_ID, PreferredCulture, Theme, NewPersonAddedToAllSites, AutoEnrollCredToAllPersonsSites, SearchIncludeDeletedPeople, SearchActiveType, SearchVisitType, SearchTodaysVisitsOnly, SearchSortOn, SearchSortDirection, SearchPersonType_ID, SearchSite_ID) " &
                          "VALUES (@ID, @PreferredCulture, @Theme, @NewPersonAddedToAllSites, @AutoEnrollCredToAllPersonsSites, @SearchIncludeDeletedPeople, @SearchActiveType, @SearchVisitType, @SearchTodaysVisitsOnly, @SearchSortOn, @SearchSortDirection, @SearchPersonType_ID, @SearchSite_ID)",
                          "@ID", _principal.ID, "@PreferredCulture", PreferredCulture.Name, "@Theme", Theme,
                          "@NewPersonAddedToAllSites", NewPersonAddedToAllSites, "@AutoEnrollCredToAllPersonsSites", AutoEnrollCredToAllPersonsSites,
                          "@SearchIncludeDeletedPeople", criteria.IncludeDeletedPeople,
                          "@SearchActiveType", If(criteria.AnyActiveType.HasValue, CObj(CInt(criteria.AnyActiveType.Value)), Nothing),
                          "@SearchVisitType", If(criteria.VisitType.HasValue, CObj(CInt(criteria.VisitType.Value)), Nothing),
                          "@SearchTodaysVisitsOnly", criteria.TodaysVisitsOnly, "@SearchSortOn", criteria.SortOn, "@SearchSortDirection", criteria.SortDirection,
                          "@SearchPersonType_ID", If(criteria.PersonType Is Nothing, Nothing, CObj(criteria.PersonType.ID)),
                          "@SearchSite_ID", If(criteria.WorkingSite Is Nothing, Nothing, CObj(criteria.WorkingSite.ID))},
            New Object() {"DELETE FROM ValvivioPrincipalPreferredSites WHERE Principal_ID = @ID", "@ID", _principal.ID}}
        For index As Integer = 0 To PreferredSites.Count - 1
            statements.Add(New Object() {"INSERT INTO ValvivioPrincipalPreferredSites (Principal_ID, Site_ID, SortOrder) VALUES (@ID, @Site_ID, @SortOrder)",
                                         "@ID", _principal.ID, "@Site_ID", PreferredSites(index).ID, "@SortOrder", index})
        Next
        DAL.ExecuteInTransaction(statements)
    End Sub
End Class
