' Handles the form for giving EPlex group access levels a time zone: the user picks a site, a door
' group, a group, some doors and a time zone, and ApplyProperties writes that time zone onto the
' matching access levels. Each selection is held both as an ID and as a resolved object. Setting
' an ID looks up the object among the current user's sites or in the selected site. So the site
' should be chosen before the door group and the door IDs, which resolve against it when they are
' set. The option lists are built from the current selections.
Imports System.ComponentModel.DataAnnotations
Imports System.Web
Imports AuroraWeb.HtmlHelpers
Imports Valvivio

Public Class EPlexGroupAccessControlViewModel

	' Local data members
	Private _selectedSite As Site
	Private _selectedSiteID As Guid
	Private _selectedDoorGroup As DoorGroup
	Private _selectedDoorGroupID As Guid
	Private _selectedGroup As Group
	Private _selectedGroupID As Guid
	Private _selectedEPlexDoors As New List(Of EPlexDoor)
	Private _selectedEPlexDoorIDs As New List(Of Guid)
	Private _selectedTimeZoneID As Guid
	Private _selectedTimeZone As TimeZone = TimeZone.NotApplicable
	''' <summary>
	''' Counts reruns of ApplyProperties after a concurrency conflict. It is only ever incremented,
	''' so the limit of three applies over the whole life of the instance.
	''' </summary>
	Private _attemptsToFixConcurrency As Integer = 0

	' Public properties
	Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
		Get
			' Sites come from the current request's user as a ValvivioPrincipal. A missing or
			' empty list gives an empty list rather than Nothing.
			Dim ws = CType(HttpContext.Current.User, ValvivioPrincipal).Sites
			If ws IsNot Nothing AndAlso ws.Count > 0 Then
				Return ws.OrderBy(Function(s) s.Name)
			Else
				Return New List(Of Site)
			End If
		End Get
	End Property

	Public ReadOnly Property DoorGroups As IEnumerable(Of DoorGroup)
		Get
			Dim result As New List(Of DoorGroup)
			If SelectedSite IsNot Nothing Then
				result = New List(Of DoorGroup)(
					From dg As DoorGroup
					In SelectedSite.DoorGroups
					Select dg
				)
			End If

			Return result.OrderBy(Function(dg) dg.Name)
		End Get
	End Property

	Public Property SelectedSite As Site
		Get
			' The site is looked up once and then cached. If no site has the ID, the lookup runs
			' again on the next get.
			If _selectedSite Is Nothing And Not Equals(_selectedSiteID, Guid.Empty) Then
				_selectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Equals(x.ID, _selectedSiteID))
			End If
			Return _selectedSite
		End Get
		Set(value As Site)
			_selectedSite = value
			' Refresh this when the selected site changes...
			If value IsNot Nothing Then
				_selectedSite.RefreshDoorGroupAccessLevels(False)
			End If
		End Set
	End Property

	Public Property SelectedSiteID As Guid
		Get
			Return _selectedSiteID
		End Get
		Set(value As Guid)
			_selectedSiteID = value
			If Not Equals(_selectedSiteID, Guid.Empty) Then
				' This assigns through the property so the refresh in its setter runs. An empty ID
				' leaves any earlier site in place.
				SelectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Equals(x.ID, _selectedSiteID))
			End If
		End Set
	End Property

	Public Property SelectedGroupID As Guid
		Get
			Return _selectedGroupID
		End Get
		Set(value As Guid)
			_selectedGroupID = value
			' Without a site the group is not resolved here, but the SelectedGroup getter tries
			' again once a site exists.
			If SelectedSite IsNot Nothing AndAlso Not Equals(_selectedGroupID, Guid.Empty) Then
				_selectedGroup = SelectedSite.Groups.FirstOrDefault(Function(x) Equals(x.ID, _selectedGroupID))
			End If
		End Set
	End Property

	Public Property SelectedGroup As Group
		Get
			' This re-resolves on every get while a site and an ID exist. So a group assigned
			' through the setter is replaced by the ID lookup, which can give Nothing.
			If SelectedSite IsNot Nothing AndAlso Not Equals(_selectedGroupID, Guid.Empty) Then
				_selectedGroup = SelectedSite.Groups.FirstOrDefault(Function(x) Equals(x.ID, _selectedGroupID))
			End If
			Return _selectedGroup
		End Get
		Set(value As Group)
			_selectedGroup = value
		End Set
	End Property

	Public Property SelectedDoorGroup As DoorGroup
		Get
			' Unlike the group, the door group is looked up only when nothing is cached yet.
			If _selectedDoorGroup Is Nothing AndAlso SelectedSite IsNot Nothing And Not Equals(_selectedDoorGroupID, Guid.Empty) Then
				_selectedDoorGroup = SelectedSite.DoorGroups.FirstOrDefault(Function(x) Equals(x.ID, _selectedDoorGroupID))
			End If
			Return _selectedDoorGroup
		End Get
		Set(value As DoorGroup)
			_selectedDoorGroup = value
		End Set
	End Property

	Public Property SelectedDoorGroupID As Guid
		Get
			Return _selectedDoorGroupID
		End Get
		Set(value As Guid)
			_selectedDoorGroupID = value
			If SelectedSite IsNot Nothing And Not Equals(_selectedDoorGroupID, Guid.Empty) Then
				_selectedDoorGroup = SelectedSite.DoorGroups.FirstOrDefault(Function(x) Equals(x.ID, _selectedDoorGroupID))
			End If
		End Set
	End Property

	Public Property SelectedEPlexDoorIDs As List(Of Guid)
		Get
			Return _selectedEPlexDoorIDs
		End Get
		Set(value As List(Of Guid))
			If value Is Nothing Then
				_selectedEPlexDoorIDs.Clear()
				_selectedEPlexDoors.Clear()
			Else
				' The caller's list becomes the backing list, and the door list is rebuilt to
				' match it.
				_selectedEPlexDoorIDs = value
				_selectedEPlexDoors.Clear()

				Dim listOfDoors As New List(Of EPlexDoor)
				' Doors come from the selected door group, or else from every door group of the
				' site. An ID with no matching door stays in the ID list but adds no door. For
				' example, IDs {A, B} where only A exists give one door and two IDs.
				For Each doorID In _selectedEPlexDoorIDs

					If SelectedDoorGroup IsNot Nothing AndAlso TypeOf (SelectedDoorGroup) Is DoorGroup Then
						listOfDoors.AddRange(SelectedDoorGroup.AssignedDoors.Select(Function(d) d))
					Else
						For Each dg As DoorGroup In DoorGroups
							listOfDoors.AddRange(dg.AssignedDoors.Select(Function(d) d))
						Next
					End If

					Dim matchedDoor = listOfDoors.FirstOrDefault(Function(d) Equals(d.ID, doorID))
					If matchedDoor IsNot Nothing Then
						SelectedEPlexDoors.Add(matchedDoor)
					End If

				Next
			End If
		End Set
	End Property

	Public Property SelectedEPlexDoors As List(Of EPlexDoor)
		Get
			Return _selectedEPlexDoors
		End Get
		Set(value As List(Of EPlexDoor))
			If value Is Nothing Then
				_selectedEPlexDoors.Clear()
			Else
				' The ID list is rebuilt from the doors so the two lists stay in step.
				_selectedEPlexDoors = value
				_selectedEPlexDoorIDs.Clear()
				For Each selectedDoor In _selectedEPlexDoors
					_selectedEPlexDoorIDs.Add(selectedDoor.ID)
				Next
			End If
		End Set
	End Property

	Public Property SelectedTimeZoneID As Guid
		Get
			Return _selectedTimeZoneID
		End Get
		Set(value As Guid)
			_selectedTimeZoneID = value
			' An unknown ID makes the time zone Nothing, which ApplyProperties reports as a
			' missing time zone.
			_selectedTimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) Equals(tz.ID, value))
		End Set
	End Property

	Public Property SelectedTimeZone As TimeZone
		Get
			Return _selectedTimeZone
		End Get
		Set(value As TimeZone)
			_selectedTimeZone = value
			_selectedTimeZoneID = value.ID
		End Set
	End Property

	Public ReadOnly Property TimeZoneOptions As IEnumerable(Of TimeZone)
		Get
			Dim tzOptions As New List(Of TimeZone)
			' With a door group, the options are NotApplicable followed by the time zones of that
			' group's schedules. Without one, they are NotApplicable and Always.
			If SelectedDoorGroup IsNot Nothing Then
				tzOptions.Add(TimeZone.NotApplicable)
				tzOptions.AddRange(
					From tzSettings As DoorGroupSchedule
					In SelectedDoorGroup.Schedules
					Select tzSettings.TimeZone
				)
			Else
				tzOptions.AddRange({TimeZone.NotApplicable, TimeZone.Always})
			End If
			Return tzOptions
		End Get
	End Property

	Public ReadOnly Property Groups As IEnumerable(Of Group)
		Get
			If SelectedSite IsNot Nothing Then
				Return SelectedSite.Groups.Where(
					Function(g)
						Return g.Active And g.IsEPlex
					End Function).Select(Function(g) g).OrderBy(Function(g) g.Name)
			Else
				Return New List(Of Group)
			End If
		End Get
	End Property

	Public ReadOnly Property GroupAccessLevels As IEnumerable(Of EPlexGroupAccessLevel)
		Get
			' This reads the fields directly, so it does no lazy lookup. It gives Nothing, not an
			' empty sequence, until both the door group and the group are resolved.
			If _selectedDoorGroup IsNot Nothing AndAlso _selectedGroup IsNot Nothing AndAlso (IsMobile() = False OrElse _selectedDoorGroup IsNot Nothing) Then
				_selectedSite.EPlexGroupAccessLevels.Refresh(True)
				Return _selectedSite.EPlexGroupAccessLevels.Where(
					Function(dgal As EPlexGroupAccessLevel)
						Return dgal.Group = _selectedGroup AndAlso dgal.EPlexDoor.Parent = _selectedDoorGroup
					End Function).OrderBy(Function(dgal) dgal.EPlexDoor.Name)
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' Returns the errors keyed by property name, and an empty dictionary means the time zone was
	''' applied. The door error uses the key "SelectedReaderIDs".
	''' </summary>
	Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
		Dim errors As New Dictionary(Of String, ValidationException)

		If SelectedSite Is Nothing Then
			errors.Add("SelectedSiteID", New ValidationException(RetrieveResource("NoSelectedSite")))
		End If

		If SelectedGroup Is Nothing Then
			errors.Add("SelectedGroupID", New ValidationException(RetrieveResource("NoSelectedGroup")))
		End If

		If SelectedEPlexDoorIDs.Count = 0 Then
			errors.Add("SelectedReaderIDs", New ValidationException(RetrieveResource("NoSelectedDGALReaders")))
		End If

		If SelectedTimeZone Is Nothing Then
			errors.Add("SelectedTimeZoneID", New ValidationException(RetrieveResource("NoSelectedDGALTimeZone")))
		End If

		' Only apply the changes when there are no errors
		If errors.Count = 0 Then
			Try
				' The access levels are refreshed first. Then each selected door gets the level
				' matching that door and the selected group. Doors with no such level are skipped
				' without an error.
				SelectedSite.EPlexGroupAccessLevels.Refresh(False)
				For Each doorID As Guid In SelectedEPlexDoorIDs
					Dim gal As EPlexGroupAccessLevel = SelectedSite.EPlexGroupAccessLevels.FirstOrDefault(Function(g) Equals(g.EPlexDoor.ID, doorID) And Equals(g.Group.ID, SelectedGroupID))

					If gal IsNot Nothing Then
						gal.TimeZone = SelectedTimeZone
					End If
				Next
			Catch vex As ValidationException
				' Levels already updated earlier in the loop are not undone here.
				errors.Add("SelectedTimeZoneID", vex)
			Catch kce As ValvivioConcurrencyException
				' After a refresh the whole method runs again. On the fourth conflict the counter
				' is already 3, so the conflict's message is reported under the time zone key
				' instead.
				SelectedSite.EPlexGroupAccessLevels.Refresh(False)
				If _attemptsToFixConcurrency < 3 Then
					_attemptsToFixConcurrency += 1
					Return ApplyProperties()
				Else
					errors.Add("SelectedTimeZoneID", New ValidationException(kce.Message, kce))
				End If
			End Try
		End If

		Return errors
	End Function

End Class
