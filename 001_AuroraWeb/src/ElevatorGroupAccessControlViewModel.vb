' Backs a web form that sets the time zone on elevator group access levels for a chosen site,
' group, bank and set of floors. MVC binding fills the ID properties, whose setters look up the
' matching objects among the current ValvivioPrincipal's sites. App logic can instead set the
' object properties directly, and some getters fill in an object later from its stored ID. Group,
' bank and floor lookups search within SelectedSite, so the site must be resolved first.
' ApplyProperties then checks the selections, writes the time zone onto existing access levels,
' retries on concurrency conflicts and returns errors keyed by property name.
Imports System.ComponentModel.DataAnnotations
Imports System.Web
Imports AuroraWeb.HtmlHelpers
Imports Valvivio
Imports Valvivio.Enums

Public Class ElevatorGroupAccessControlViewModel

    Private _selectedSite As Site
    Private _selectedSiteID As Guid
    Private _selectedBank As Bank
    Private _selectedBankID As Guid
    Private _selectedGroupID As Guid
    Private _selectedGroup As Group
    ''' <summary>
    ''' The floor ID list and the floor object list are kept in step: setting either one rebuilds
    ''' the other.
    ''' </summary>
    Private _selectedFloorIDs As List(Of Guid) = New List(Of Guid)
    Private _selectedFloors As List(Of Floor) = New List(Of Floor)
    Private _selectedTimeZoneID As Guid
    Private _selectedTimeZone As TimeZone = TimeZone.NotApplicable
    ''' <summary>
    ''' Counts concurrency retries made by ApplyProperties; it lives on the instance and is never
    ''' reset in this class, so the cap applies across all calls on one model.
    ''' </summary>
    Private _attemptsToFixConcurrency As Integer = 0

#Region "To Be Populated By MVC"

    Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
        Get
            ' Fails with InvalidCastException if the current user is not a ValvivioPrincipal.
            Return CType(HttpContext.Current.User, ValvivioPrincipal).Sites.OrderBy(Function(s) s.Name)
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty list rather than Nothing when no site is resolved, so views can enumerate
    ''' it directly.
    ''' </summary>
    Public ReadOnly Property Banks As IEnumerable(Of Bank)
        Get
            Dim result As IEnumerable(Of Bank)
            If SelectedSite IsNot Nothing Then
                result = SelectedSite.Banks.OrderBy(Function(s) s.Name).Select(Function(p) p)
            Else
                result = New List(Of Bank)
            End If
            Return result
        End Get
    End Property

#End Region

    ' Define properties in a way that minimizes calls to database

    Public Property SelectedSite As Site
        Get
            ' The lookup runs only while nothing is cached and an ID is present; with an empty ID
            ' this returns whatever app logic assigned, possibly Nothing.
            If _selectedSite Is Nothing And Not _selectedSiteID.Equals(Guid.Empty) Then
                ' Getting from Database
                _selectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
            End If

            Return _selectedSite
        End Get
        Set(value As Site)
            ' Setting from App Logic
            _selectedSite = value
            If value IsNot Nothing Then
                ' Every assigned site, including one resolved from SelectedSiteID, reloads its
                ' elevator group access levels.
                _selectedSite.RefreshElevatorGroupAccessLevels()
            End If
        End Set
    End Property
    Public Property SelectedSiteID As Guid
        Get
            Return _selectedSiteID
        End Get
        Set
            ' Setting from MVC Binding
            _selectedSiteID = Value
            If Not _selectedSiteID.Equals(Guid.Empty) Then
                ' An ID not among the user's sites assigns Nothing here; an empty ID leaves the
                ' previous site in place.
                SelectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
            End If
        End Set
    End Property

    Public Property SelectedGroupID As Guid
        Get
            Return _selectedGroupID
        End Get
        Set(value As Guid)
            ' Setting from MVC Binding
            _selectedGroupID = value
            ' If this ID is bound before SelectedSiteID, no site exists yet and the group stays
            ' unresolved here; the getter below looks it up again later.
            If SelectedSite IsNot Nothing AndAlso Not _selectedGroupID.Equals(Guid.Empty) Then
                _selectedGroup = SelectedSite.Groups.FirstOrDefault(Function(x) x.ID.Equals(_selectedGroupID))
            End If
        End Set
    End Property
    Public Property SelectedGroup As Group
        Get
            ' The lookup runs on every read while a site and an ID exist, so it replaces any group
            ' that app logic set directly.
            If SelectedSite IsNot Nothing AndAlso Not _selectedGroupID.Equals(Guid.Empty) Then
                _selectedGroup = SelectedSite.Groups.FirstOrDefault(Function(x) x.ID.Equals(_selectedGroupID))
            End If
            Return _selectedGroup
        End Get
        Set(value As Group)
            ' Setting from App Logic
            _selectedGroup = value
        End Set
    End Property


    Public Property SelectedBank As Bank
        Get
            ' Once found, the bank is cached and later reads skip the search.
            If _selectedBank Is Nothing AndAlso SelectedSite IsNot Nothing And Not _selectedBankID.Equals(Guid.Empty) Then
                ' Getting from Database
                _selectedBank = SelectedSite.Banks.FirstOrDefault(Function(x) x.ID.Equals(_selectedBankID))
            End If
            Return _selectedBank
        End Get
        Set(value As Bank)
            ' Setting from App Logic
            _selectedBank = value
        End Set
    End Property
    Public Property SelectedBankID As Guid
        Get
            Return _selectedBankID
        End Get
        Set
            ' Setting from MVC Binding
            _selectedBankID = Value
            ' Like the group, this depends on the site already being resolved when the ID is
            ' bound.
            If SelectedSite IsNot Nothing And Not _selectedBankID.Equals(Guid.Empty) Then
                _selectedBank = SelectedSite.Banks.FirstOrDefault(Function(x) x.ID.Equals(_selectedBankID))
            End If
        End Set
    End Property

    Public Property SelectedFloorIDs As List(Of Guid)
        Get
            Return _selectedFloorIDs
        End Get
        Set
            ' Setting from MVC Binding
            If Value IsNot Nothing Then
                ' Each ID is matched against the selected bank's floors, or against the floors of
                ' every bank in the site when no bank is set. Unmatched IDs are kept here but
                ' produce no floor object, so the two lists can differ: IDs {A, B} with B unknown
                ' give two IDs and one floor.
                _selectedFloorIDs = Value
                _selectedFloors.Clear()
                Dim dbFloors As New List(Of Floor)
                For Each fID In _selectedFloorIDs
                    If SelectedBank IsNot Nothing AndAlso TypeOf SelectedBank Is Bank Then
                        dbFloors.AddRange(SelectedBank.Floors.Select(Function(f) f))
                    Else
                        For Each p In Banks
                            dbFloors.AddRange(p.Floors.Select(Function(f) f))
                        Next
                    End If
                    ' Candidates are appended on every pass, and the first floor whose ID matches
                    ' is taken.
                    Dim dbFloor = dbFloors.FirstOrDefault(Function(f) f.ID.Equals(fID))
                    If dbFloor IsNot Nothing Then
                        SelectedFloors.Add(dbFloor)
                    End If
                Next
            Else
                ' Nothing clears both lists instead of storing null, so the getters never return
                ' Nothing.
                _selectedFloorIDs.Clear()
                _selectedFloors.Clear()
            End If
        End Set
    End Property
    Public Property SelectedFloors As List(Of Floor)
        Get
            Return _selectedFloors
        End Get
        Set(value As List(Of Floor))
            ' Setting from App Logic
            If value IsNot Nothing Then
                _selectedFloors = value
                _selectedFloorIDs.Clear()
                For Each p In _selectedFloors
                    _selectedFloorIDs.Add(p.ID)
                Next
            Else
                _selectedFloors.Clear()
            End If
        End Set
    End Property

    Public Property SelectedTimeZoneID As Guid
        Get
            Return _selectedTimeZoneID
        End Get
        Set
            ' Setting from MVC Binding
            Dim tzID As Guid = Value
            _selectedTimeZoneID = tzID
            ' An ID with no matching application time zone leaves SelectedTimeZone as Nothing,
            ' which ApplyProperties reports as an error.
            _selectedTimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) tz.ID.Equals(tzID))

        End Set
    End Property
    Public Property SelectedTimeZone As TimeZone
        Get
            Return _selectedTimeZone
        End Get
        Set
            ' Setting from App Logic
            _selectedTimeZone = Value
            ' Reads Value.ID to keep the ID in step with the object.
            _selectedTimeZoneID = Value.ID
        End Set
    End Property

    Public ReadOnly Property TimeZoneOptions As IEnumerable(Of TimeZone)
        Get
            Dim tzs As New List(Of TimeZone)

            If SelectedSite IsNot Nothing Then
                ' Offers only weekly-schedule time zones defined on the site. Without a site, the
                ' two fixed options are offered instead.
                tzs.AddRange(SelectedSite.TimeZones.Where(Function(tzSettings) tzSettings.TimeZone.Type = ScheduleTypes.Weekly).Select(Function(tzSettings) tzSettings.TimeZone))
            Else
                tzs.AddRange({TimeZone.NotApplicable, TimeZone.AllDay})
            End If

            Return tzs
        End Get
    End Property

    Public ReadOnly Property Groups As IEnumerable(Of Group)
        Get
            Dim result As IEnumerable(Of Group)

            If SelectedSite IsNot Nothing Then
                ' Only active groups are offered, sorted by name.
                result = SelectedSite.Groups.Where(Function(g) g.Active).Select(Function(g) g).OrderBy(Function(g) g.Name)
            Else
                result = New List(Of Group)
            End If

            Return result
        End Get
    End Property

    Public ReadOnly Property GroupAccessLevels As IEnumerable(Of ElevatorGroupAccessLevel)
        Get
            ' Reads the backing fields rather than the properties, so no lookup from IDs happens
            ' here. The result is Nothing unless site and group were already resolved, and on
            ' mobile a bank is also required.
            If _selectedSite IsNot Nothing AndAlso _selectedGroup IsNot Nothing Then
                If Not IsMobile() OrElse _selectedBank IsNot Nothing Then
                    ' The levels are reloaded on each read before filtering.
                    _selectedSite.ElevatorGroupAccessLevels.Refresh(True)
                    If _selectedBank Is Nothing Then
                        Return _selectedSite.ElevatorGroupAccessLevels.Where(Function(dgal) dgal.Group = _selectedGroup).OrderBy(Function(dgal) dgal.Floor.Name)
                    Else
                        ' With a bank set, the list narrows to floors whose parent is that bank.
                        Return _selectedSite.ElevatorGroupAccessLevels.Where(Function(dgal) dgal.Group = _selectedGroup AndAlso dgal.Floor.Parent = _selectedBank).OrderBy(Function(dgal) dgal.Floor.Name)
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property


    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
        ' Each key is the name of the bound property an error belongs to. An empty key carries an
        ' error that belongs to no single field.
        Dim errorList As New Dictionary(Of String, ValidationException)

        If SelectedSite Is Nothing Then
            errorList.Add("SelectedSiteID", New ValidationException(RetrieveResource("NoSelectedSite")))
        End If

        If SelectedGroup Is Nothing Then
            errorList.Add("SelectedGroupID", New ValidationException(RetrieveResource("NoSelectedGroup")))
        End If

        ' Counts bound IDs, not resolved floors, so IDs that matched no floor still pass this
        ' check.
        If SelectedFloorIDs.Count = 0 Then
            errorList.Add("SelectedFloorIDs", New ValidationException(RetrieveResource("NoSelectedEGALFloors")))
        End If

        If SelectedTimeZone Is Nothing Then
            errorList.Add("SelectedTimeZoneID", New ValidationException(RetrieveResource("NoSelectedEGALTimeZone")))
        End If

        If errorList.Count = 0 Then
            ' Reloads the levels so the matching below works on current data.
            SelectedSite.ElevatorGroupAccessLevels.Refresh()

            Try

                For Each fID In SelectedFloorIDs
                    ' Only access levels that already exist for this floor and group are updated;
                    ' floor IDs without one are skipped and nothing is created.
                    Dim existingEGAL = SelectedSite.ElevatorGroupAccessLevels.FirstOrDefault(Function(g) g.Floor.ID.Equals(fID) And g.Group.ID.Equals(SelectedGroupID))
                    If existingEGAL IsNot Nothing Then
                        existingEGAL.TimeZone = SelectedTimeZone
                    End If
                Next

            Catch ex As ValidationException
                ' The loop stops at the first failing assignment; floors handled before it keep
                ' the new time zone.
                errorList.Add("SelectedTimeZoneID", ex)
            Catch cex As ValvivioConcurrencyException
                SelectedSite.ElevatorGroupAccessLevels.Refresh()
                ' Attempts run with the counter at 0, 1, 2 and 3, so the first call plus three
                ' retries. A fourth conflict is returned as an error instead of recursing.
                If _attemptsToFixConcurrency < 3 Then
                    _attemptsToFixConcurrency += 1
                    ' The retry's error list replaces this one, which is still empty at this
                    ' point.
                    Return ApplyProperties()
                Else
                    errorList.Add(String.Empty, New ValidationException(cex.Message, cex))
                End If
            End Try


        End If

        Return errorList
    End Function

End Class
