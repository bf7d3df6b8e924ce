' Backs a door-status page where the user picks one of the signed-in ValvivioPrincipal's sites,
' then a door group within that site. Posted IDs are resolved into objects by the ID setters or,
' later, lazily by the object getters. Door groups are looked up through SelectedSite, so
' SelectedSiteID must be set before SelectedDoorGroupID for the setter to resolve the group.
' Reading SelectedDoorGroup also refreshes its doors' statuses.
Imports System.Web

Public Class EPlexDoorStatusViewModel
    Private _selectedSite As Valvivio.Site
    Private _selectedSiteID As Guid
    Private _selectedDoorGroup As Valvivio.DoorGroup
    Private _selectedDoorGroupID As Guid
    ''' <summary>
    ''' Built once on first read and reused by later reads of RefreshTimerOptions.
    ''' </summary>
    Private _refreshTimerOptions As List(Of Double)

    Public Property RefreshTimer As Double

    Public ReadOnly Property RefreshTimerOptions As List(Of Double)
        Get
            If _refreshTimerOptions Is Nothing Then
                _refreshTimerOptions = New List(Of Double)
                ' The loop runs from 0 to 19 inclusive, giving 20 options.
                For i As Double = 0 To 19
                    _refreshTimerOptions.Add(i)
                Next
            End If
            Return _refreshTimerOptions
        End Get
    End Property

    Public ReadOnly Property SiteOptions As IEnumerable(Of Valvivio.Site)
        Get
            ' Only the sites held by the signed-in ValvivioPrincipal are offered, sorted by name.
            Dim sites = CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites
            If sites IsNot Nothing AndAlso sites.Count > 0 Then
                Return sites.OrderBy(Function(s) s.Name)
            Else
                Return New List(Of Valvivio.Site)
            End If
        End Get
    End Property

    Public ReadOnly Property DoorGroups As IEnumerable(Of Valvivio.DoorGroup)
        Get
            If SelectedSite IsNot Nothing Then
                ' TypeOf keeps only items that really are DoorGroup and also drops Nothing
                ' entries. The Select returns each item unchanged.
                Dim groups = SelectedSite.DoorGroups _
                    .Where(Function(dg) TypeOf dg Is Valvivio.DoorGroup) _
                    .Select(Function(dg) dg)

                If groups IsNot Nothing AndAlso groups.Any Then
                    Return groups.OrderBy(Function(dg) dg.Name)
                End If
            End If

            Return New List(Of Valvivio.DoorGroup)
        End Get
    End Property

    Public Property SelectedSite As Valvivio.Site
        Get
            ' Resolves the site when only the ID is known. If no site matches, the field stays
            ' Nothing and the lookup is repeated on the next read.
            If _selectedSite Is Nothing And Not _selectedSiteID = Guid.Empty Then
                _selectedSite = CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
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
            ' An empty ID keeps whatever site was resolved before.
            If Not _selectedSiteID = Guid.Empty Then
                _selectedSite = CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If
        End Set
    End Property

    Public Property SelectedDoorGroup As Valvivio.DoorGroup
        Get
            If _selectedDoorGroup Is Nothing AndAlso SelectedSite IsNot Nothing And Not _selectedDoorGroupID = Guid.Empty Then
                _selectedDoorGroup = SelectedSite.DoorGroups.FirstOrDefault(Function(x) x.ID = _selectedDoorGroupID)
            End If

            ' Every read of this getter refreshes statuses. The first door is checked alone: if
            ' its ArmedStatus is still Unknown after refreshing, the whole group is refreshed with
            ' False before each door is refreshed again.
            If _selectedDoorGroup IsNot Nothing AndAlso _selectedDoorGroup.AssignedDoors.Count > 0 Then
                _selectedDoorGroup.AssignedDoors(0).RefreshStatus()
                If CType(_selectedDoorGroup.AssignedDoors(0), Valvivio.TogglableDevice).ArmedStatus = Valvivio.Enums.DeviceStatus.Unknown Then
                    _selectedDoorGroup.Refresh(False)
                End If
                For Each door In _selectedDoorGroup.AssignedDoors
                    door.RefreshStatus()
                Next
            End If
            Return _selectedDoorGroup
        End Get
        Set(value As Valvivio.DoorGroup)
            _selectedDoorGroup = value
        End Set
    End Property

    Public Property SelectedDoorGroupID As Guid
        Get
            Return _selectedDoorGroupID
        End Get
        Set(value As Guid)
            _selectedDoorGroupID = value
            ' Depends on SelectedSite, so the site ID must already be set. If it is not, the group
            ' stays unresolved until the getter retries lazily.
            If SelectedSite IsNot Nothing And Not _selectedDoorGroupID = Guid.Empty Then
                _selectedDoorGroup = SelectedSite.DoorGroups.FirstOrDefault(Function(x) x.ID = _selectedDoorGroupID)
            End If
        End Set
    End Property

    Public Sub RefreshSelectedDoorGroup()
        ' Reading the property resolves the group and refreshes its doors, so the field is
        ' non-Nothing on the next line.
        If SelectedDoorGroup IsNot Nothing Then
            _selectedDoorGroup.Refresh(False)
        End If
    End Sub

End Class
