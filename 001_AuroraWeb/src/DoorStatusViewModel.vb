' Backs a door status page where the user picks a site and then a control unit, resolving both
' from IDs against the sites of the current request's user. Setting SelectedSiteID looks the site
' up at once, and SelectedPanelID then searches that site's panels, so the site must be known
' first for that lookup. The getters fall back to lookups from the stored IDs. Every read of
' SelectedPanel refreshes door status, so dependent properties repeat that work.
Imports Valvivio

Public Class DoorStatusViewModel
    Inherits Object


    Dim _selectedSite As Site
    Dim _selectedSiteID As Guid

    Dim _selectedPanel As ACU
    Dim _selectedPanelID As Guid

    Private _refreshTimerOptions As List(Of Double)
    Private _RefreshTimer As Double

    Public Property RefreshTimer As Double
        Get
            Return _RefreshTimer
        End Get
        Set(value As Double)
            _RefreshTimer = value
        End Set
    End Property

    Public ReadOnly Property RefreshTimerOptions As List(Of Double)
        Get
            If _refreshTimerOptions Is Nothing Then
                _refreshTimerOptions = New List(Of Double)

                ' Gives 20 choices, 0 through 19. The list is built on first read and then reused.
                For i = 0.0 To 19.0 Step 1.0
                    _refreshTimerOptions.Add(i)
                Next
            End If

            Return _refreshTimerOptions
        End Get
    End Property

    Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
        Get
            Dim actUser As ValvivioPrincipal = CType(Web.HttpContext.Current.User, ValvivioPrincipal)

            Dim s As WorkingSiteList = actUser.Sites

            If s IsNot Nothing AndAlso s.Count > 0 Then
                ' With no sites or an empty list, a new empty list is returned, never Nothing.
                Return s.OrderBy(Function(x) x.Name)
            Else
                Return New List(Of Site)
            End If
        End Get
    End Property

    Public ReadOnly Property Panels As IEnumerable(Of ACU)
        Get
            If SelectedSite IsNot Nothing Then
                ' Only panels that are ACU instances are kept. Other panel types never appear as
                ' options.
                Dim l = SelectedSite.Panels.Where(Function(p) TypeOf p Is ACU).Select(Function(p) CType(p, ACU))

                If l IsNot Nothing AndAlso l.Any Then
                    Return l.OrderBy(Function(s) s.Name)
                End If
            End If

            Return New List(Of ACU)
        End Get
    End Property

    Public Property SelectedSite As Site
        Get
            ' The lookup runs only when no site is cached and an ID is set. If nothing matches,
            ' the site stays Nothing and the lookup is tried again on the next read.
            If _selectedSite Is Nothing And _selectedSiteID <> Guid.Empty Then
                Dim actUser As ValvivioPrincipal = CType(Web.HttpContext.Current.User, ValvivioPrincipal)

                _selectedSite = actUser.Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If

            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
        End Set
    End Property

    Public Property SelectedSiteID As Guid
        Get
            Return _selectedSiteID
        End Get
        Set(value As Guid)
            _selectedSiteID = value

            ' Setting Guid.Empty stores the ID but keeps any site resolved earlier.
            If _selectedSiteID <> Guid.Empty Then
                Dim actUser As ValvivioPrincipal = CType(Web.HttpContext.Current.User, ValvivioPrincipal)

                _selectedSite = actUser.Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If
        End Set
    End Property

    Public Property SelectedPanel As ACU
        Get
            If _selectedPanel Is Nothing AndAlso SelectedSite IsNot Nothing And _selectedPanelID <> Guid.Empty Then
                ' If nothing matches, the panel stays Nothing and the lookup is repeated on the
                ' next read.
                _selectedPanel = CType(SelectedSite.Panels.FirstOrDefault(Function(x) x.ID = _selectedPanelID), ACU)
            End If

            ' The first door is the probe. If its armed status is still Unknown after its own
            ' refresh, the panel-wide refresh runs before each door is refreshed again.
            If _selectedPanel IsNot Nothing AndAlso _selectedPanel.Doors.Count > 0 Then
                CType(_selectedPanel.Doors(0), Valvivio.TogglableDevice).RefreshStatus()

                If CType(_selectedPanel.Doors(0), Valvivio.TogglableDevice).ArmedStatus = Valvivio.Enums.DeviceStatus.Unknown Then
                    _selectedPanel.RefreshDoorStatus()
                End If

                For Each d In _selectedPanel.Doors
                    d.RefreshStatus()
                Next
            End If

            Return _selectedPanel
        End Get
        Set(value As ACU)
            _selectedPanel = value
        End Set
    End Property

    Public ReadOnly Property SelectedPanelDoors As DoorList
        Get
            ' This reads SelectedPanel twice when a panel is set, so every door is refreshed twice
            ' per call.
            If SelectedPanel IsNot Nothing Then
                Return SelectedPanel.Doors
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property SelectedPanelID As Guid
        Get
            Return _selectedPanelID
        End Get
        Set(value As Guid)
            _selectedPanelID = value

            ' When no site is resolved yet, only the ID is stored. The SelectedPanel getter finds
            ' the panel once the site is available.
            If SelectedSite IsNot Nothing And _selectedPanelID <> Guid.Empty Then
                _selectedPanel = CType(SelectedSite.Panels.FirstOrDefault(Function(x) x.ID = _selectedPanelID), ACU)
            End If
        End Set
    End Property
End Class
