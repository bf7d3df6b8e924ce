' Holds a floor-status page's site and bank selection, turning posted IDs into site and bank
' objects drawn from the current user's ValvivioPrincipal site list. Site lookups go through
' SelectedSite, whose getter also resets the shared _banks list, so Banks and SelectedBank depend
' on it. The bank ID is only resolved when it is set if a site is already known, so SelectedSiteID
' should be set before SelectedBankID. RefreshFloorStatuses reads the cached bank field, so the
' bank must be resolved first.
Imports System.Web
Imports System.Web.Mvc

Public Class FloorStatusViewModel

    Private _selectedSite As Valvivio.Site
    Private _selectedSiteID As Guid
    Private _selectedBank As Valvivio.Bank
    Private _selectedBankID As Guid
    Private _selectedECU As Valvivio.ECU
    Private _selectedECUID As Guid
    Private _refreshTimerOptions As List(Of Double)
    Private _banks As New List(Of Valvivio.Bank)

    Public Property RefreshTimer As Double

#Region " Properties "
    
    Public ReadOnly Property RefreshTimerOptions As List(Of Double)
        Get
            ' The list is built on the first read and reused, giving 20 options: 0, 1, … 19.
            If _refreshTimerOptions Is Nothing Then
                _refreshTimerOptions = New List(Of Double)
                For i As Double = 0 To 19
                    _refreshTimerOptions.Add(i)
                Next
            End If

            Return _refreshTimerOptions
        End Get
    End Property

    ''' <summary>
    ''' Returns a list of sites which are available for selection
    ''' </summary>
    ''' <returns>IEnumerable of the available sites, ordered by name</returns>
    Public ReadOnly Property SiteOptions As IEnumerable(Of Valvivio.Site)
        Get
            ' The current user must be a ValvivioPrincipal, or DirectCast throws
            ' InvalidCastException.
            Dim s As Valvivio.WorkingSiteList = DirectCast(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites
            If s IsNot Nothing AndAlso s.Count > 0 Then
                Return s.OrderBy(Function(c) c.Name)
            Else
                Return New List(Of Valvivio.Site)
            End If


        End Get
    End Property

    Public ReadOnly Property Banks As IEnumerable(Of Valvivio.Bank)
        Get
            ' Reading SelectedSite may reset _banks to an empty list, so _banks is reloaded here
            ' from the site's banks before ordering.
            If SelectedSite IsNot Nothing Then
                _banks = _selectedSite.Banks.ToList()

                If _banks IsNot Nothing Then
                    Return _banks.OrderBy(Function(b) b.Name)
                End If
            End If

            ' With no site this returns the empty list that the SelectedSite getter just stored,
            ' unordered.
            Return _banks
        End Get
    End Property

    Public Property SelectedSite As Valvivio.Site
        Get
            ' A lookup happens only when no site is cached and an ID is set. In every other case
            ' _banks is cleared, even when a cached site is returned.
            If _selectedSite Is Nothing And (Not _selectedSiteID = Guid.Empty) Then
                _selectedSite = DirectCast(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
                If _selectedSite IsNot Nothing Then
                    _banks = _selectedSite.Banks.ToList()
                Else
                    _banks = New List(Of Valvivio.Bank)
                End If
            Else
                _banks = New List(Of Valvivio.Bank)
            End If
            Return _selectedSite
        End Get
        Set(value As Valvivio.Site)
            _selectedSite = value
        End Set
    End Property

    Public Property SelectedSiteID As Guid
        Get
            Return _selectedSiteID
        End Get
        Set(value As Guid)
            _selectedSiteID = value
            ' An empty ID leaves any previously cached site in place, so the getter keeps
            ' returning it.
            If Not _selectedSiteID = Guid.Empty Then
                _selectedSite = DirectCast(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If
        End Set
    End Property

    Public Property SelectedBank As Valvivio.Bank
        Get
            ' The bank is looked up again when no bank is cached but an ID is set, or when the cached
            ' bank's ID differs from _selectedBankID.
            If SelectedSite IsNot Nothing AndAlso
                ((_selectedBank Is Nothing AndAlso Not _selectedBankID = Guid.Empty) OrElse
                (_selectedBank IsNot Nothing AndAlso Not _selectedBankID = _selectedBank.ID)) Then
                _selectedBank = SelectedSite.Banks.FirstOrDefault(Function(x) x.ID = _selectedBankID)

            ElseIf _selectedBankID = Guid.Empty Then

                _selectedBank = Nothing


            End If
            Return _selectedBank
        End Get
        Set(value As Valvivio.Bank)
            _selectedBank = value
        End Set
    End Property

    Public Sub RefreshFloorStatuses()
        ' Uses the field, not the SelectedBank property, so nothing happens unless the bank was
        ' already resolved by the setter or by reading SelectedBank. A bank with no floors is
        ' skipped.
        If _selectedBank IsNot Nothing AndAlso _selectedBank.Floors.Count > 0 Then
            ' If the first floor's status is still Unknown, the first ECU is queried before
            ' every floor refreshes.
            _selectedBank.Floors.Item(0).RefreshStatus()
            If _selectedBank.ECUs.Count > 0 AndAlso _selectedBank.Floors.Item(0).ArmedStatus = Valvivio.Enums.DeviceStatus.Unknown Then

                _selectedBank.ECUs.Item(0).GetFloorsStatus()

            End If

            For Each f As Valvivio.Floor In _selectedBank.Floors
                f.RefreshStatus()
            Next
        End If
    End Sub

    Public Property SelectedBankID As Guid
        Get
            Return _selectedBankID
        End Get
        Set(value As Guid)
            _selectedBankID = value
            ' If no site is known yet, the bank stays unresolved until SelectedBank is read, which
            ' looks it up by the stored ID.
            If Not SelectedSite Is Nothing And Not _selectedBankID = Guid.Empty Then

                _selectedBank = SelectedSite.Banks.FirstOrDefault(Function(x) x.ID = _selectedBankID)

            End If
        End Set
    End Property

#End Region

End Class
