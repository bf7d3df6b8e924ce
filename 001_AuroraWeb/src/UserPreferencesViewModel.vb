' Builds an editable copy of the preferences of the ValvivioPrincipal on the current thread and
' writes edits back to it. ResetFromUser reads the culture, the two enrollment flags and the
' preferred sites, and splits the principal's enrolled sites into preferred sites and the
' remaining options. It also prepares a default person search criteria view model. ApplyProperties
' copies the fields back into the principal's Preferences and then rebuilds the options from what
' was saved. The constructor runs ResetFromUser, so the principal captured there is the one
' ApplyProperties later updates.
Imports System.Threading
Imports Valvivio
Imports System.Globalization

Public Class UserPreferencesViewModel
    Private _currentUser As ValvivioPrincipal
    Private _preferredSites As List(Of Valvivio.Site)
    Private _selectedPreferredSites As List(Of Guid)
    Private _siteOptions As List(Of Valvivio.Site)
    Private _preferredLanguage As CultureInfo
    Private _enrollNewPeopleInAllSites As Boolean
    Private _enrollNewCredentialsInAllPersonSites As Boolean
    Private _RefreshOnly As Boolean
    Private _ReturnURL As String
    Private _cultureOptions As List(Of CultureInfo)
    Private _defaultPersonSearchCriteria As PersonSearchCriteria
    Private _defaultPersonSerachCritieraVM As PersonSearchCriteriaViewModel

#Region "Properties"
    Public Property RefreshOnly() As Boolean
        Get
            Return _RefreshOnly
        End Get
        Set(ByVal value As Boolean)
            _RefreshOnly = value
        End Set
    End Property

    Public Property ReturnURL() As String
        Get
            Return _ReturnURL
        End Get
        Set(value As String)
            _ReturnURL = value
        End Set
    End Property

    Public ReadOnly Property SiteOptions() As List(Of Valvivio.Site)
        Get
            ' Returns a new list sorted by Name on each call, so adding to or removing from the
            ' result leaves the stored options unchanged.
            Return _siteOptions.OrderBy(Function(s) s.Name).ToList
        End Get
    End Property

    Public ReadOnly Property PreferredSites() As List(Of Valvivio.Site)
        Get
            ' Returns the stored list itself, so changes a caller makes to it are what
            ' ApplyProperties writes back.
            Return _preferredSites
        End Get
    End Property

    Public Property EnrollNewPeopleInAllSites() As Boolean
        Get
            Return _enrollNewPeopleInAllSites
        End Get
        Set(ByVal value As Boolean)
            _enrollNewPeopleInAllSites = value
        End Set
    End Property

    Public Property AutoEnrollCredToAllPersonsSites() As Boolean
        Get
            Return _enrollNewCredentialsInAllPersonSites
        End Get
        Set(ByVal value As Boolean)
            _enrollNewCredentialsInAllPersonSites = value
        End Set
    End Property

    Public Property PreferredLanguage() As CultureInfo
        Get
            Return _preferredLanguage
        End Get
        Set(ByVal value As CultureInfo)
            _preferredLanguage = value
        End Set
    End Property

    Public ReadOnly Property CultureOptions() As List(Of CultureInfo)
        Get
            ' Built on first read and cached, so every later call returns the same list of four
            ' neutral cultures.
            If _cultureOptions Is Nothing Then
                _cultureOptions = New List(Of CultureInfo)
                _cultureOptions.Add(New CultureInfo("en"))
                _cultureOptions.Add(New CultureInfo("fr"))
                _cultureOptions.Add(New CultureInfo("es"))
                _cultureOptions.Add(New CultureInfo("pt"))
            End If
            Return _cultureOptions
        End Get
    End Property

    Public ReadOnly Property DefaultPersonSerachCritieraVM() As PersonSearchCriteriaViewModel
        Get
            Return _defaultPersonSerachCritieraVM
        End Get
    End Property

    Public ReadOnly Property SelectedPreferredSites() As List(Of Guid)
        Get
            Return _selectedPreferredSites
        End Get
    End Property


#End Region

    Public Sub New()
        ResetFromUser()
    End Sub

    Public Sub ResetFromUser()
        ' TryCast gives Nothing for any other principal type; the lists are then left empty and
        ' the language and flag fields keep their previous values.
        _currentUser = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        ' Existing lists are cleared rather than replaced, so a caller still holding the list from
        ' PreferredSites sees it emptied by a reset.
        If _siteOptions Is Nothing Then
            _siteOptions = New List(Of Site)
        Else
            _siteOptions.Clear()
        End If

        If _preferredSites Is Nothing Then
            _preferredSites = New List(Of Site)
        Else
            _preferredSites.Clear()
        End If

        If _selectedPreferredSites Is Nothing Then
            _selectedPreferredSites = New List(Of Guid)
        Else
            _selectedPreferredSites.Clear()
        End If

        If Not _currentUser Is Nothing Then
            'setup the extra preferences
            _preferredLanguage = _currentUser.Preferences.PreferredCulture
            _enrollNewPeopleInAllSites = _currentUser.Preferences.NewPersonAddedToAllSites
            _enrollNewCredentialsInAllPersonSites = _currentUser.Preferences.AutoEnrollCredToAllPersonsSites

            'get the sites not yet entered into the preferred sites list
            For Each site As Valvivio.Site In _currentUser.EnrolledSites
                ' Sites are matched by ID, not by reference. For example, with enrolled sites A, B
                ' and C and preferred site B, the options become A and C.
                Dim existing As Valvivio.Site = _currentUser.Preferences.PreferredSites.FirstOrDefault(Function(x) Equals(x.ID, site.ID))
                If existing Is Nothing Then
                    _siteOptions.Add(site)
                End If
            Next

            For Each s As Valvivio.Site In _currentUser.Preferences.PreferredSites
                ' Nothing entries in the stored preferred list are skipped, so PreferredSites
                ' holds no Nothing items.
                If s IsNot Nothing Then
                    _preferredSites.Add(s)
                End If
            Next
        End If

        'get or create the default person search criteria view model
        If _defaultPersonSearchCriteria Is Nothing Then
            ' The criteria object and its view model are created only once; later resets reuse
            ' them and only rerun SetToDefaultCriteria.
            _defaultPersonSearchCriteria = New PersonSearchCriteria()
        End If
        If _defaultPersonSerachCritieraVM Is Nothing Then
            _defaultPersonSerachCritieraVM = New PersonSearchCriteriaViewModel
        End If
        'setup the default criteria
        _defaultPersonSearchCriteria.SetToDefaultCriteria()
        'set the criteria to the view model
        _defaultPersonSerachCritieraVM.PersonSearchCriteria = _defaultPersonSearchCriteria
    End Sub

    ''' <summary>
    ''' Requires a ValvivioPrincipal when the model was built or last reset, because _currentUser is
    ''' used here without a check.
    ''' </summary>
    Public Sub ApplyProperties()
        'set the auto prefs
        _currentUser.Preferences.PreferredCulture = _preferredLanguage
        _currentUser.Preferences.NewPersonAddedToAllSites = _enrollNewPeopleInAllSites
        _currentUser.Preferences.AutoEnrollCredToAllPersonsSites = _enrollNewCredentialsInAllPersonSites
        'add the new preferred sites
        _currentUser.Preferences.PreferredSites.Clear()
        For Each site As Valvivio.Site In _preferredSites
            ' A preferred site whose ID is no longer among the enrolled sites is dropped. When the
            ' ID matches, the object from _preferredSites is stored, not the enrolled instance.
            Dim s As Valvivio.Site = _currentUser.EnrolledSites.FirstOrDefault(Function(x) Equals(x.ID, site.ID))
            If Not s Is Nothing Then
                _currentUser.Preferences.PreferredSites.Add(site)
            End If
        Next
        'remove all selected preferred sites from the options
        _siteOptions.Clear()
        ' The options are rebuilt from the list just saved. After this step they equal the
        ' enrolled sites minus the stored preferred sites, which also removes any option the
        ' caller moved into PreferredSites.
        For Each site As Site In _currentUser.EnrolledSites
            Dim existing As Site = _currentUser.Preferences.PreferredSites.FirstOrDefault(Function(x) Equals(x.ID, site.ID))
            If existing Is Nothing Then
                _siteOptions.Add(site)
            End If
        Next
        'set the view model to update criteria with user preferences
        _defaultPersonSerachCritieraVM.PersonSearchCriteria.SetAsUserPreferences()
    End Sub

End Class
