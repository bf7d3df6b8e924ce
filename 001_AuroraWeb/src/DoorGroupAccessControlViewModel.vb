' Holds the selections of a door-group access form (site, panel, group, readers and time zone) and
' writes the chosen time zone onto the matching door group access levels. Selections usually
' arrive as IDs and are resolved against the current user's ValvivioPrincipal sites. Panel, group
' and reader lookups go through SelectedSite, so the site ID has to be set before the others can
' resolve. The option lists for the form are derived from the selected site. ApplyProperties
' validates the selections, applies the time zone and retries on concurrency conflicts.
Imports System.ComponentModel.DataAnnotations
Imports System.Web
Imports System.Web.Mvc
Imports Valvivio
Imports System.Web.Mvc.Html

Public Class DoorGroupAccessControlViewModel
    Private _selectedSite As Site
    Private _selectedSiteID As Guid
    Private _selectedPanel As ACU
    Private _selectedPanelID As Guid
    Private _selectedGroupID As Guid
    Private _selectedGroup As Group
    Private _selectedReaderIDs As New List(Of Guid)
    Private _selectedReaders As New List(Of Reader)
    Private _selectedTimeZoneID As Guid
    Private _selectedTimeZone As TimeZone = TimeZone.NotApplicable
    ''' <summary>
    ''' Only ever incremented, including across the recursive ApplyProperties calls, so one instance
    ''' gets at most three retries in its lifetime.
    ''' </summary>
    Private _attemptsToFixConcurrency As Integer = 0

    Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
        Get
            ' CType throws InvalidCastException if the request's principal is not a
            ' ValvivioPrincipal.
            Return CType(HttpContext.Current.User, ValvivioPrincipal).Sites.OrderBy(Function(s) s.Name)
        End Get
    End Property

    Public ReadOnly Property Panels As IEnumerable(Of ACU)
        Get
            ' Keeps only panels of type ACU. With no site it yields an empty sequence rather than
            ' Nothing.
            Return New List(Of ACU)(If(SelectedSite IsNot Nothing,
                                   SelectedSite.Panels.Where(Function(p) TypeOf p Is ACU).Select(Function(p) CType(p, ACU)),
                                   New List(Of ACU))) _
                    .OrderBy(Function(p) p.Name)
        End Get
    End Property

    Public Property SelectedSite As Site
        Get
            ' Resolves lazily and caches the result. A Guid compared with Nothing equals
            ' Guid.Empty, and an unmatched ID leaves the field Nothing, so the lookup is retried
            ' on the next read.
            If _selectedSite Is Nothing And Not _selectedSiteID = Nothing Then
                _selectedSite =
                    CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
            End If
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' Every assignment of a site refreshes that site's door group access levels.
            If value IsNot Nothing Then _selectedSite.RefreshDoorGroupAccessLevels(False)
        End Set
    End Property

    Public Property SelectedSiteID As Guid
        Get
            Return _selectedSiteID
        End Get
        Set(value As Guid)
            _selectedSiteID = value
            ' An empty Guid changes only the stored ID and keeps whatever site object was already
            ' selected.
            If Not _selectedSiteID.Equals(Guid.Empty) Then
                SelectedSite =
                    CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
            End If
        End Set
    End Property

    Public Property SelectedGroupID As Guid
        Get
            Return _selectedGroupID
        End Get
        Set(value As Guid)
            _selectedGroupID = value
            ' Resolves only if the site is already known. Otherwise the stored group is left as it
            ' was until the getter resolves it.
            If SelectedSite IsNot Nothing AndAlso Not _selectedGroupID.Equals(Guid.Empty) Then _
                _selectedGroup = SelectedSite.Groups.FirstOrDefault(Function(x) x.ID.Equals(_selectedGroupID))
        End Set
    End Property

    Public Property SelectedGroup As Group
        Get
            ' Re-resolves on every read while an ID is stored, so a group assigned through the
            ' setter is replaced by the lookup result, or by Nothing if the ID matches no group.
            If SelectedSite IsNot Nothing AndAlso Not _selectedGroupID.Equals(Guid.Empty) Then _
                _selectedGroup = SelectedSite.Groups.FirstOrDefault(Function(x) x.ID.Equals(_selectedGroupID))
            Return _selectedGroup
        End Get
        Set(value As Group)
            _selectedGroup = value
        End Set
    End Property

    Public Property SelectedPanel As ACU
        Get
            ' Falls back to the ID lookup only when no panel object is held yet.
            If _selectedPanel Is Nothing AndAlso SelectedSite IsNot Nothing And Not _selectedPanelID.Equals(Guid.Empty) Then _
                _selectedPanel = SelectedSite.Panels.FirstOrDefault(Function(x) x.ID.Equals(_selectedPanelID))
            Return _selectedPanel
        End Get
        Set(value As ACU)
            _selectedPanel = value
        End Set
    End Property

    Public Property SelectedPanelID As Guid
        Get
            Return _selectedPanelID
        End Get
        Set(value As Guid)
            _selectedPanelID = value
            ' Unlike the getter, this resolves eagerly and overwrites any panel already held.
            If SelectedSite IsNot Nothing And Not _selectedPanelID.Equals(Guid.Empty) Then _
                _selectedPanel = SelectedSite.Panels.FirstOrDefault(Function(x) x.ID.Equals(_selectedPanelID))
        End Set
    End Property


    Public Property SelectedReaderIDs As List(Of Guid)
        Get
            Return _selectedReaderIDs
        End Get
        Set(value As List(Of Guid))
            ' Unmatched IDs are dropped from SelectedReaders but stay in SelectedReaderIDs. For
            ' example, IDs {A, B} with only A present gives SelectedReaders = [A] while the ID
            ' list keeps both. Nothing empties both lists.
            If value IsNot Nothing Then
                _selectedReaderIDs = value
                _selectedReaders.Clear()
                Dim readers As New List(Of Valvivio.Reader)
                ' The candidate list is declared outside the loop, so it grows with every ID and
                ' can hold the same readers more than once. FirstOrDefault still returns the first
                ' match.
                For Each id In _selectedReaderIDs
                    Dim currentID As Guid = id
                    ' With a panel selected, only its readers count. Otherwise the readers of
                    ' every ACU panel on the site are searched.
                    If SelectedPanel IsNot Nothing AndAlso TypeOf SelectedPanel Is ACU Then
                        readers.AddRange(SelectedPanel.Readers.Select(Function(r) r))
                    Else
                        For Each currentPanel In Panels
                            readers.AddRange(currentPanel.Readers.Select(Function(r) r))
                        Next
                    End If

                    Dim matchedReader As Reader = readers.FirstOrDefault(Function(r) r.ID.Equals(currentID))
                    If matchedReader IsNot Nothing Then SelectedReaders.Add(matchedReader)
                Next
            Else
                _selectedReaderIDs.Clear()
                _selectedReaders.Clear()
            End If
        End Set
    End Property

    Public Property SelectedReaders As List(Of Reader)
        Get
            Return _selectedReaders
        End Get
        Set(value As List(Of Reader))
            ' The ID list is rebuilt from the assigned readers. Nothing clears only the reader
            ' list and leaves the IDs in place.
            If value IsNot Nothing Then
                _selectedReaders = value
                _selectedReaderIDs.Clear()
                For Each selectedReader In _selectedReaders
                    _selectedReaderIDs.Add(selectedReader.ID)
                Next
            Else
                _selectedReaders.Clear()
            End If
        End Set
    End Property

    Public Property SelectedTimeZoneID As Guid
        Get
            Return _selectedTimeZoneID
        End Get
        Set(value As Guid)
            _selectedTimeZoneID = value
            ' An unknown ID sets the time zone to Nothing, which ApplyProperties then reports as a
            ' missing time zone.
            _selectedTimeZone =
                ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) tz.ID.Equals(value))
        End Set
    End Property

    Public Property SelectedTimeZone As TimeZone
        Get
            Return _selectedTimeZone
        End Get
        Set(value As TimeZone)
            _selectedTimeZone = value
            ' The value must not be Nothing, because its ID is read here.
            _selectedTimeZoneID = value.ID
        End Set
    End Property

    Public ReadOnly Property TimeZoneOptions As IEnumerable(Of TimeZone)
        Get
            Dim tzList As New List(Of TimeZone)
            If SelectedSite IsNot Nothing Then
                ' With a site, only door-schedule time zones are offered. Without one, the two
                ' fixed choices are offered.
                tzList.AddRange(SelectedSite.TimeZones.Where(Function(tzSettings) tzSettings.TimeZone.Type = Enums.ScheduleTypes.DoorSchedule).Select(Function(tzSettings) tzSettings.TimeZone))
            Else
                tzList.AddRange({TimeZone.NotApplicable, TimeZone.AllDay})
            End If
            Return tzList
        End Get
    End Property


    Public ReadOnly Property Groups As IEnumerable(Of Group)
        Get
            ' Inactive groups are excluded, and the result is sorted by name.
            Return If(SelectedSite IsNot Nothing,
                SelectedSite.Groups.Where(Function(g) g.Active).Select(Function(g) g).OrderBy(Function(g) g.Name),
                New List(Of Group))
        End Get
    End Property

    Public ReadOnly Property GroupAccessLevels As IEnumerable(Of DoorGroupAccessLevel)
        Get
            ' Reads the backing fields, not the lazy getters, so a site or group known only by ID
            ' yields Nothing. On mobile a panel must also be chosen. Matching uses reference
            ' identity, so the group must be the instance taken from this site's collection.
            If _selectedSite IsNot Nothing AndAlso _selectedGroup IsNot Nothing Then
                If Not HtmlHelpers.AuroraWebExtensions.IsMobile() OrElse _selectedPanel IsNot Nothing Then
                    _selectedSite.DoorGroupAccessLevels.Refresh(True)
                    If _selectedPanel Is Nothing Then
                        Return (From dgal As DoorGroupAccessLevel In _selectedSite.DoorGroupAccessLevels
                                Where dgal.Group Is _selectedGroup).OrderBy(Function(dgal) dgal.Reader.Name)
                    Else
                        Return (From dgal As DoorGroupAccessLevel In _selectedSite.DoorGroupAccessLevels
                                Where dgal.Group Is _selectedGroup AndAlso dgal.Reader.Parent Is _selectedPanel).OrderBy(Function(dgal) dgal.Reader.Name)
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The keys are property names, so callers can attach each error to its form field. An empty
    ''' dictionary means the time zone was applied.
    ''' </summary>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
        Dim errorList As New Dictionary(Of String, ValidationException)

        If SelectedSite Is Nothing Then _
            errorList.Add(NameOf(SelectedSiteID), New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedSite")))

        If SelectedGroup Is Nothing Then _
            errorList.Add(NameOf(SelectedGroupID), New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedGroup")))

        If SelectedReaderIDs.Count = 0 Then _
            errorList.Add(NameOf(SelectedReaderIDs), New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedDGALReaders")))

        If SelectedTimeZone Is Nothing Then _
            errorList.Add(NameOf(SelectedTimeZoneID), New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedDGALTimeZone")))

        ' Each validation adds under a different key, and the catch blocks run only when the list
        ' is empty, so no Add hits a duplicate key.
        If errorList.Count = 0 Then
            Try
                SelectedSite.DoorGroupAccessLevels.Refresh(False)
                For Each r As Guid In SelectedReaderIDs
                    Dim readerID As Guid = r
                    ' Matches on both reader ID and group ID. A reader with no existing access
                    ' level for the group is skipped silently, and no new level is created.
                    Dim dgal As DoorGroupAccessLevel = SelectedSite.DoorGroupAccessLevels.FirstOrDefault(Function(g) g.Reader.ID.Equals(readerID) And g.Group.ID.Equals(SelectedGroupID))
                    ' If this assignment throws partway through the loop, readers processed before
                    ' it keep their new time zone.
                    If dgal IsNot Nothing Then dgal.TimeZone = SelectedTimeZone
                Next
            Catch ex As ValidationException
                errorList.Add(NameOf(SelectedTimeZoneID), ex)

            Catch ex As ValvivioConcurrencyException
                ' Reloads the levels and reruns the whole method. Conflicts on four consecutive
                ' attempts mean three retries (counter 0→1→2→3), after which the fourth conflict
                ' is returned as a validation error.
                SelectedSite.DoorGroupAccessLevels.Refresh(False)
                If _attemptsToFixConcurrency < 3 Then
                    _attemptsToFixConcurrency += 1
                    Return ApplyProperties()
                Else
                    errorList.Add(NameOf(SelectedTimeZoneID), New ValidationException(ex.Message))
                End If
            End Try
        End If

        Return errorList
    End Function

End Class
