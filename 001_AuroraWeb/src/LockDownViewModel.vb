' Holds the selections of a lockdown form for a site: the chosen site, its ACU panels and E-Plex
' doors, and the active tab. It also carries out the lockdown. Sites, panels and doors are
' resolved from the sites of the current request user. The ID setters turn posted GUIDs into
' objects, and the object setters rebuild the ID lists. DoLockdown validates the selection, sends
' each panel its own request, sends the doors as one batch, waits, then polls their statuses. It
' gathers every outcome into a dictionary of ValidationException instead of throwing, and it reads
' the panel and door ID lists against SelectedSite, so the site ID should be bound before those
' lists.
Imports Valvivio.Enums
Imports Valvivio
Imports System.Web
Imports System.ComponentModel.DataAnnotations

Public Class LockDownViewModel
    Private _selectedSite As Site
    Private _selectedSiteID As Guid
    Private _selectedPanels As New List(Of Panel)
    Private _selectedPanelIDs As New List(Of Guid)
    Private _selectedEPlexDoors As New List(Of EPlexDoor)
    Private _selectedEPlexDoorIDs As New List(Of Guid)
    Private _selectedTab As String
    ''' <summary>
    ''' SelectedTab accepts only these two values; anything else falls back to the first one.
    ''' </summary>
    Private _personTabOptions() As String = {"#acu-tab", "#eplex-tab"}
    ''' <summary>
    ''' Kept as text and returned unchanged; nothing in this class parses or checks it.
    ''' </summary>
    Private _enableLockdown As String = "False"

    Public Sub New()
        ' Starts on the same tab that SelectedTab uses as its fallback.
        _selectedTab = "#acu-tab"
    End Sub

    Public Property EnableLockdown As String
        Get
            Return _enableLockdown
        End Get
        Set(value As String)
            _enableLockdown = value
        End Set
    End Property

    Public Property SelectedTab As String
        Get
            Return _selectedTab
        End Get
        Set(value As String)
            ' Null, blank or unknown values such as "#other-tab" all become "#acu-tab", and the
            ' match is case-sensitive.
            If String.IsNullOrWhiteSpace(value) OrElse Not _personTabOptions.Contains(value) Then
                _selectedTab = "#acu-tab"
            Else
                _selectedTab = value
            End If
        End Set
    End Property

    Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
        Get
            ' This requires the current user to be a ValvivioPrincipal. Sites are ordered by
            ' name, and an empty list is returned when the user has none.
            Dim sites As WorkingSiteList = CType(HttpContext.Current.User, ValvivioPrincipal).Sites
            If sites IsNot Nothing AndAlso sites.Count > 0 Then
                Return sites.OrderBy(Function(s) s.Name)
            Else
                Return New List(Of Site)
            End If
        End Get
    End Property

    Public Property SelectedSite As Site
        Get
            ' Resolves the site lazily from the stored ID. Guid.Empty means no site, so the lookup
            ' is skipped. An ID not among the user's sites leaves Nothing, and the lookup runs
            ' again on the next read.
            If _selectedSite Is Nothing And Not _selectedSiteID.Equals(Guid.Empty) Then
                _selectedSite = DirectCast(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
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
            ' Setting Guid.Empty keeps whatever site object was held before instead of clearing
            ' it.
            If Not _selectedSiteID.Equals(Guid.Empty) Then
                _selectedSite = DirectCast(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
            End If
        End Set
    End Property

    Public Property SelectedPanelIDs() As List(Of Guid)
        Get
            Return _selectedPanelIDs
        End Get
        Set(ByVal value As List(Of Guid))
            If value IsNot Nothing Then
                ' The caller's list is stored by reference, so the caller's later changes to it
                ' show through this property.
                _selectedPanelIDs = value
                _selectedPanels.Clear()
                Dim selectedPanelList As List(Of Panel) = New List(Of Panel)
                For Each Id As Guid In _selectedPanelIDs
                    ' With a known site, only its panels are candidates. Without one, panels from
                    ' every site the user has are searched, so an ID from any of them resolves.
                    If SelectedSite IsNot Nothing AndAlso TypeOf SelectedSite Is Site Then
                        selectedPanelList.AddRange(SelectedSite.Panels.Select(Function(p) p))
                    Else
                        For Each optionSite As Site In SiteOptions
                            selectedPanelList.AddRange(optionSite.Panels.Select(Function(p) p))
                        Next
                    End If
                    ' An ID with no matching panel is skipped, so SelectedPanels can end up
                    ' shorter than SelectedPanelIDs.
                    Dim sp As Panel = selectedPanelList.FirstOrDefault(Function(p) p.ID.Equals(Id))
                    If sp IsNot Nothing Then
                        SelectedPanels.Add(sp)
                    End If
                Next
            Else
                ' Null empties both lists in place rather than replacing them.
                _selectedPanelIDs.Clear()
                _selectedPanels.Clear()
            End If
        End Set
    End Property

    Public Property SelectedPanels() As List(Of Panel)
        Get
            Return _selectedPanels
        End Get
        Set(ByVal value As List(Of Panel))
            If value IsNot Nothing Then
                _selectedPanels = value
                ' Rebuilds the ID list from the new panels so that both lists hold the same items.
                _selectedPanelIDs.Clear()
                For Each p As Panel In _selectedPanels
                    _selectedPanelIDs.Add(p.ID)
                Next
            Else
                ' Null empties only the panel list; the stored IDs stay as they were.
                _selectedPanels.Clear()
            End If
        End Set
    End Property

    Public Property SelectedEPlexDoors() As List(Of EPlexDoor)
        Get
            Return _selectedEPlexDoors
        End Get
        Set(ByVal value As List(Of EPlexDoor))
            If value IsNot Nothing Then
                _selectedEPlexDoors = value
                ' Same pairing as for panels: the door IDs are rebuilt from the doors just
                ' assigned.
                _selectedEPlexDoorIDs.Clear()
                For Each d As EPlexDoor In _selectedEPlexDoors
                    _selectedEPlexDoorIDs.Add(d.ID)
                Next
            Else
                _selectedEPlexDoors.Clear()
            End If
        End Set
    End Property

    Public Property SelectedEPlexDoorIDs() As List(Of Guid)
        Get
            Return _selectedEPlexDoorIDs
        End Get
        Set(ByVal value As List(Of Guid))
            If value IsNot Nothing Then
                _selectedEPlexDoorIDs = value
                _selectedEPlexDoors.Clear()
                Dim selectedDoorList As List(Of EPlexDoor) = New List(Of EPlexDoor)
                For Each Id As Guid In _selectedEPlexDoorIDs
                    If SelectedSite IsNot Nothing AndAlso TypeOf SelectedSite Is Site Then
                        ' Doors are reached only through a site's door groups, and the first door
                        ' with a matching ID wins.
                        For Each group As DoorGroup In SelectedSite.DoorGroups
                            selectedDoorList.AddRange(group.AssignedDoors.Select(Function(d) d))
                        Next
                    Else
                        For Each optionSite As Site In SiteOptions
                            For Each group As DoorGroup In optionSite.DoorGroups
                                selectedDoorList.AddRange(group.AssignedDoors.Select(Function(d) d))
                            Next
                        Next
                    End If
                    Dim sd As EPlexDoor = selectedDoorList.FirstOrDefault(Function(d) d.ID.Equals(Id))
                    If sd IsNot Nothing Then
                        SelectedEPlexDoors.Add(sd)
                    End If
                Next
            Else
                _selectedEPlexDoorIDs.Clear()
                _selectedEPlexDoors.Clear()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty dictionary when everything succeeds. Keys name the form field for input
    ''' problems, the serial number for a failed panel, and fixed names for the door batch and the
    ''' polling outcomes.
    ''' </summary>
    Public Function DoLockdown() As Dictionary(Of String, ValidationException)
        Dim validationErrors As New Dictionary(Of String, ValidationException)

        If SelectedSite Is Nothing Then validationErrors.Add("SelectedSiteID", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedSite")))

        ' The site check and this check both run, so both messages can come back together.
        If SelectedPanelIDs.Count = 0 AndAlso SelectedEPlexDoorIDs.Count = 0 Then
            validationErrors.Add("SelectedPanelIDs", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedItemsToLockdown")))
        End If

        ' Nothing is sent unless validation passed, which also guarantees SelectedSite is set for
        ' every lookup below.
        If validationErrors.Count = 0 Then
            Try
                Dim panelFailures As Integer
                Dim eplexFailures As Integer

                ' Send all Panels in the Lockdown List, Catch any that fail and add them to the failed list to display to the user
                If SelectedPanelIDs.Count > 0 Then
                    For Each Id As Guid In SelectedPanelIDs
                        ' Panels are looked up in the selected site only, so IDs that resolved
                        ' against another site are passed over here.
                        Dim selectedPanel As Panel = SelectedSite.Panels.FirstOrDefault(Function(g) g.ID.Equals(Id))
                        If selectedPanel IsNot Nothing Then
                            ' A failing panel is logged and recorded, and the loop then goes on to
                            ' the remaining panels.
                            Try
                                Call selectedPanel.ChangeLockDownState(LockDownStatus.LockingDown)
                            Catch ex As Exception
                                ErrorManagement.LogError(String.Format("Lockdown failed for panel {0} at {1}:{2}{3}", selectedPanel.SerialNumber, Date.Now.ToString, Environment.NewLine, ex.ToString))
                                validationErrors.Add(String.Format("{0}", selectedPanel.SerialNumber), New ValidationException(String.Format(HtmlHelpers.AuroraWebExtensions.RetrieveResource("PanelLockdownFailed"), selectedPanel.SerialNumber)))
                                panelFailures += 1
                            End Try
                        End If
                    Next
                End If

                ' Send all EPlex Locks in the Lockdown list.  Catch any that fail and add them to the failed list to display to the user
                If SelectedEPlexDoorIDs.Count > 0 Then
                    ' Each ID takes the first group that holds it, and Exit For ends the group
                    ' search, so a door in two groups is queued once.
                    Dim lockdownDoors As New List(Of EPlexDoor)
                    For Each id As Guid In SelectedEPlexDoorIDs
                        For Each group As DoorGroup In SelectedSite.DoorGroups
                            Dim selectedEPlexDoor As EPlexDoor = group.AssignedDoors.FirstOrDefault(Function(d) d.ID.Equals(id))
                            If selectedEPlexDoor IsNot Nothing Then
                                lockdownDoors.Add(selectedEPlexDoor)
                                Exit For
                            End If
                        Next
                    Next
                    Try
                        If lockdownDoors.Count > 0 Then
                            ' All doors go in one call under the thread's principal. One exception
                            ' therefore marks the whole batch as failed with a single entry,
                            ' unlike the per-panel handling.
                            Call EPlexDoor.ChangeLockDownState(Threading.Thread.CurrentPrincipal, lockdownDoors.ToArray, LockDownStatus.LockingDown)
                        End If
                    Catch ex As Exception
                        ErrorManagement.LogError(String.Format("Lockdown failed for E-Plex Locks at {0}:{1}{2}", Date.Now.ToString, Environment.NewLine, ex.ToString))
                        validationErrors.Add("ChangeEPlexLockdownState", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("EPlexLockdownFailed")))
                        eplexFailures += 1
                    End Try
                End If

                ' After a brief pause to allow the device to respond to the status request, check the lockdown status of each of the devices.
                Threading.Thread.Sleep(7000)

                Dim refreshSucceeded As Boolean = False
                Dim pollRetries As Integer = 0
                ' pollRetries grows once for each lagging panel in a pass, not once per pass.
                ' Three lagging panels in one pass reach the limit of 3 at once; a single lagging
                ' panel allows up to three passes.
                Do While refreshSucceeded = False And pollRetries < 3
                    ' A pass counts as good unless a panel is in neither LockedDown nor
                    ' LockingDown. With only doors selected, the first pass succeeds and the loop
                    ' ends.
                    refreshSucceeded = True
                    If SelectedPanelIDs.Count > 0 Then
                        ' Reloads panel data from the site, so the status checks below read
                        ' current values rather than those cached before the requests.
                        SelectedSite.RefreshPanels()
                        For Each Id As Guid In SelectedPanelIDs
                            Dim selectedPanel As Panel = SelectedSite.Panels.FirstOrDefault(Function(g) g.ID.Equals(Id))
                            ' A panel ID that no longer matches anything does not count against
                            ' the pass.
                            If selectedPanel IsNot Nothing AndAlso selectedPanel.LockDownStatus <> LockDownStatus.LockedDown AndAlso selectedPanel.LockDownStatus <> LockDownStatus.LockingDown Then
                                refreshSucceeded = False
                                pollRetries += 1
                            End If
                        Next
                    End If
                Loop

                Dim totalSelectedEPlexDoors As Integer = Me.SelectedEPlexDoorIDs.Count
                Dim selectedEPlexFailures As Integer = 0
                If SelectedEPlexDoorIDs.Count > 0 Then
                    ' Every door in the site is refreshed, not only the selected ones, before the
                    ' statuses are compared.
                    For Each group As DoorGroup In SelectedSite.DoorGroups
                        For Each door As EPlexDoor In group.AssignedDoors
                            door.RefreshStatus()
                        Next
                    Next
                    For Each Id As Guid In SelectedEPlexDoorIDs
                        Dim eplexStatus As EPlexDoor = Nothing
                        For Each group As DoorGroup In SelectedSite.DoorGroups
                            eplexStatus = group.AssignedDoors.FirstOrDefault(Function(d) d.ID.Equals(Id))
                            ' A door counts as failed unless it is still LockingDown. The group
                            ' loop does not stop at a match, so a door listed in two groups is
                            ' counted twice.
                            If eplexStatus IsNot Nothing AndAlso eplexStatus.LockDownStatus <> LockDownStatus.LockingDown Then
                                selectedEPlexFailures += 1
                            End If
                        Next
                    Next
                End If

                ' Select apropriate retry count failure messages
                If pollRetries >= 3 Then
                    ' Hitting the retry limit is reported as a pending status request rather than
                    ' as a failed panel.
                    Call validationErrors.Add("PanelPackets", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("StatusRequestPending")))
                End If

                ' The pending-door message needs exactly three counted door failures and no batch
                ' exception; any other count adds no door message.
                If selectedEPlexFailures = 3 AndAlso eplexFailures = 0 Then
                    Call validationErrors.Add("EPlexPackets", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("LockdownRequestPending")))
                End If

            Catch vex As ValidationException
                ' A ValidationException raised inside is stored under the empty key. Other
                ' exception types are not caught here and leave the method.
                validationErrors.Add("", vex)
            End Try
        End If

        Return validationErrors
    End Function

End Class
