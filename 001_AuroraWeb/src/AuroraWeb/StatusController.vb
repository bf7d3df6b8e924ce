Imports System.Web.Mvc
Imports AuroraWeb.HtmlHelpers
Imports Valvivio
Imports System.Web.Mvc.Ajax

Namespace AuroraWeb

    ''' <summary>
    ''' Serves the door, ePlex door, floor, online-transaction and lockdown status pages, and the
    ''' commands sent from them. Each door or floor command looks up its target among the signed-in
    ''' principal's own Sites and sends the command. It then polls stored transactions through
    ''' GetTransactionForDeviceAfterAction to decide whether the device answered. Finally it
    ''' redirects to the matching status GET, passing the outcome text as errorMessage.
    ''' </summary>
    <ErrorHandlerLogging()>
    <GeneralAccessDeniedAuthorize(Roles:="IsWebEnabled")>
    <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus, View-FloorStatus, View-OnlineTransactions")>
    Public Class StatusController
        Inherits Controller

        '
        ' GET: /Status/

        Function Index() As ActionResult
            ' An anonymous request is sent to Account/LogOn instead of rendering the view.
            If User.Identity.IsAuthenticated Then
                Return View()
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

        '
        ' GET: /Status/DoorStatus/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        Public Function DoorStatus(Optional siteID As Guid? = Nothing, Optional panelID As Guid? = Nothing, Optional refreshTimer As Double = 0, Optional errorMessage As String = Nothing) As ActionResult
            ' An anonymous caller gets the LogOn redirect rather than a status page built without
            ' a principal.
            If User.Identity.IsAuthenticated Then
                Dim doorstatusVM As New DoorStatusViewModel()
                ' Guid.Empty is treated the same as a missing value, so a redirect carrying an
                ' empty ID leaves the view model's own default selection untouched.
                If siteID.HasValue AndAlso Not Object.Equals(siteID.Value, Guid.Empty) Then
                    doorstatusVM.SelectedSiteID = siteID.Value
                End If
                If panelID.HasValue AndAlso Not Object.Equals(panelID.Value, Guid.Empty) Then
                    doorstatusVM.SelectedPanelID = panelID.Value
                End If
                ' Each door command action passes refreshTimer back in its redirect, so the
                ' interval the page was using returns with it after a command.
                doorstatusVM.RefreshTimer = refreshTimer
                ' Command actions report their outcome through this parameter. Adding it under the
                ' empty key makes it a model-level error, which MVC shows in the validation
                ' summary rather than beside a field.
                If Not String.IsNullOrEmpty(errorMessage) Then
                    ModelState.AddModelError("", errorMessage)
                End If
                Return View(doorstatusVM)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function


        '
        ' POST: /Status/DoorStatus/
        <HttpPost()>
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        Function DoorStatus(collection As FormCollection) As ActionResult
            ' Form fields are bound with TryUpdateModel, so binding problems are recorded in
            ' ModelState instead of throwing.
            Dim doorstatusVM As New DoorStatusViewModel()
            TryUpdateModel(doorstatusVM, collection)

            If Request.IsAjaxRequest Then
                ' An Ajax refresh with no resolvable site is sent back to the GET action carrying
                ' only the refresh interval, which rebuilds the page with no site or panel
                ' selected.
                If doorstatusVM.SelectedSite Is Nothing Then
                    Return RedirectToAction("DoorStatus", New With {.refreshTimer = doorstatusVM.RefreshTimer})
                Else
                    ' An Ajax refresh with a site re-renders only the partial status block.
                    Return Me.PartialView("PartialDoorStatus", doorstatusVM)
                End If
            Else
                ' A normal form post renders the full view with the bound model.
                Return View(doorstatusVM)
            End If
        End Function

        '
        ' GET: /Status/LockDoor
        <HttpGet()>
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanArm")>
        Function LockDoor(siteID As Guid, panelID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim relocked As Boolean
            ' The site is searched only among the Sites of the signed-in ValvivioPrincipal, so a
            ' site ID the user does not hold yields Nothing and no command is sent. The DirectCast
            ' throws InvalidCastException if User is any other principal type.
            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))
            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                ' actionTime is the cut-off for what counts as the device's answer. Example: a
                ' newest stored site transaction at 09:15:30 gives 09:15:31, so only transactions
                ' dated 09:15:31 or later count. When the lookup returns DateTime.MinValue, the
                ' web server's current time is used instead.
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim panel = site.Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, panelID))

                ' A missing panel, or one that is not an ACU, sends nothing and sets no message.
                ' That path ends in the StatusRequestPending text below, not
                ' MissingDoorStatusActionDetails.
                If panel IsNot Nothing AndAlso TypeOf panel Is ACU Then
                    Dim acu = DirectCast(panel, ACU)
                    Dim door = acu.Doors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    If door IsNot Nothing Then
                        ' The command is sent first and its outcome is judged only by the poll
                        ' that follows, not by this call.
                        door.Lock()
                        ' Blocks the request until a transaction for this door dated at or after
                        ' actionTime appears, for at most five attempts with 1.5 s sleeps between
                        ' them.
                        relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                    Else
                        ' Only a door ID that is absent from the panel produces the
                        ' missing-details message in this action.
                        customErrorMessage = RetrieveResource("MissingDoorStatusActionDetails")
                    End If
                End If
            End If
            ' A request that neither saw an answer nor set a message ends up with the pending
            ' text. The redirect therefore carries an empty errorMessage only when the door
            ' answered.
            If Not relocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If


            ' Reopens the GET DoorStatus on the same site and panel with the same refresh
            ' interval, so the user lands back on the panel they acted on.
            Return RedirectToAction("DoorStatus", New With {.siteID = siteID, .panelID = panelID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/UnlockDoor
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        Function UnlockDoor(siteID As Guid, panelID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim relocked As Boolean
            ' The lookup chain is the same as for locking: principal's sites, then the site's
            ' panels, then the ACU's doors.
            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))
            If site IsNot Nothing Then
                Dim panel = site.Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, panelID))
                ' The cut-off is fixed before Unlock is sent, so a transaction produced by the
                ' unlock itself is later than it and counts.
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                If panel IsNot Nothing AndAlso TypeOf panel Is ACU Then
                    Dim acu = DirectCast(panel, ACU)
                    Dim door = acu.Doors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    If door IsNot Nothing Then
                        door.Unlock()
                        ' relocked here records whether the unlock drew an answer; the same
                        ' variable name is used across the door actions.
                        relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                    Else
                        ' A door ID absent from the ACU is reported as missing details; an unknown
                        ' site or panel falls through to the pending text.
                        customErrorMessage = RetrieveResource("MissingDoorStatusActionDetails")
                    End If
                End If
            End If
            If Not relocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If

            ' The outcome is carried back exactly as in LockDoor, keyed on site, panel and refresh
            ' interval.
            Return RedirectToAction("DoorStatus", New With {.siteID = siteID, .panelID = panelID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/PulseDoor
        <HttpGet()>
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanPulse")>
        Function PulseDoor(siteID As Guid, panelID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim relocked As Boolean
            ' Pulse needs the same site, panel and door resolution before anything is sent.
            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))
            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim panel = site.Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, panelID))

                If panel IsNot Nothing AndAlso TypeOf panel Is ACU Then
                    Dim acu = DirectCast(panel, ACU)
                    Dim door = acu.Doors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    If door IsNot Nothing Then
                        ' The pulse is sent once. The request then blocks through two polls and a
                        ' fixed wait before it redirects.
                        door.Pulse()
                        ' The first poll waits for a transaction caused by the pulse itself. Its
                        ' Boolean result is discarded, and only the later poll sets relocked.
                        GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                        ' The wait is the door's RelayUnlockTime treated as seconds plus half a
                        ' second. Example: RelayUnlockTime 5 gives 5 * 1000 + 500 = 5500 ms. With
                        ' two polls of up to 7.5 s of sleeping each, one request can block for
                        ' about 20.5 s.
                        Dim pulseUnlockTime As Integer = door.RelayUnlockTime * 1000 + 500
                        Threading.Thread.Sleep(pulseUnlockTime)
                        actionTime.AddMilliseconds(pulseUnlockTime)
                        ' No list is passed in, so this call builds its own and queries the
                        ' transaction store again. It does not reuse what the first poll fetched.
                        relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                    Else
                        ' A door ID not found on the ACU is reported as missing details.
                        customErrorMessage = RetrieveResource("MissingDoorStatusActionDetails")
                    End If
                End If
            End If
            If Not relocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If


            Return RedirectToAction("DoorStatus", New With {.siteID = siteID, .panelID = panelID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/DoorTimedUnlock/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        Function DoorTimedUnlock(siteID As Guid, panelID As Guid, doorID As Guid, refreshTimer As Double, timedUnlockValue As Double) As ActionResult
            ' Nothing and String.Empty both count as "no message" in the IsNullOrEmpty checks
            ' below.
            Dim customError As String = Nothing
            Dim retransmitted As Boolean

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim panel = site.Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, panelID))

                ' TypeOf is False for Nothing, so both a missing panel and a non-ACU panel give
                ' door Nothing and fall into the missing-details branch.
                Dim door = If(TypeOf panel Is ACU,
                           DirectCast(panel, ACU).Doors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID)),
                           Nothing)

                If panel IsNot Nothing AndAlso door IsNot Nothing Then
                    Try
                        ' CInt rounds to the nearest integer with ties to even, so 2.5 becomes 2
                        ' and 3.5 becomes 4. Only an InvalidOperationException from TimedUnlock is
                        ' turned into the invalid-time message; any other exception leaves the
                        ' action.
                        door.TimedUnlock(CInt(timedUnlockValue))
                        ' retransmitted records whether the door answered after the timed unlock
                        ' was sent.
                        retransmitted = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                    Catch ex As InvalidOperationException
                        customError = RetrieveResource("WebInvalidUnlockTime")
                    End Try
                Else 'missing site, panel, & door specifics
                    customError = RetrieveResource("MissingDoorStatusActionDetails")
                End If
            Else 'missing site
                ' Unlike LockDoor, an unknown site here reports missing details instead of the
                ' pending text.
                customError = RetrieveResource("MissingDoorStatusActionDetails")
            End If

            ' The pending text is used only when no other message was set, so an invalid-time or
            ' missing-details message is never overwritten.
            If String.IsNullOrEmpty(customError) AndAlso Not retransmitted Then
                'no error, but no response from device... Status Request Pending
                customError = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("DoorStatus", New With {.siteID = siteID, .panelID = panelID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/LockAllPanelDoors/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanArm")>
        <HttpGet()>
        Function LockAllPanelDoors(siteID As Guid, panelID As Guid, Optional refreshTimer As Double = 0) As ActionResult
            Dim customError As String = String.Empty
            ' allRelocked starts False, so an unknown site or a panel that is not an ACU still
            ' ends with the pending message.
            Dim allRelocked As Boolean
            ' One list is shared by every door's poll. Transactions fetched while waiting for one
            ' door are kept, so a later door whose transaction is already in the list is confirmed
            ' without another query or sleep.
            Dim transactions As New List(Of Transaction)

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim panel = site.Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, panelID))

                If panel IsNot Nothing AndAlso TypeOf panel Is ACU Then
                    Dim acu = DirectCast(panel, ACU)

                    ' A single call covers every door of the ACU; the loop below only waits for
                    ' answers.
                    acu.DoorArmedStatusAll(False) 'sends command
                    allRelocked = True
                    ' Doors are checked one after another with no early exit. Each silent door
                    ' adds about 7.5 s of sleeping, so three silent doors block the request for
                    ' over 22 s.
                    For Each door As Door In acu.Doors
                        Dim relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID, transactions)
                        If Not relocked Then
                            allRelocked = False
                        End If
                    Next
                End If
            End If
            If Not allRelocked AndAlso String.IsNullOrEmpty(customError) Then
                customError = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("DoorStatus", New With {.siteID = siteID, .panelID = panelID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/UnlockAllPanelDoors/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        Function UnlockAllPanelDoors(siteID As Guid, panelID As Guid, Optional refreshTimer As Double = 0) As ActionResult
            Dim customError As String = String.Empty
            ' As in LockAllPanelDoors, this starts False, so an unresolved site or panel reports
            ' the pending message.
            Dim allRelocked As Boolean
            Dim transactions As New List(Of Transaction)

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim panel = site.Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, panelID))

                If panel IsNot Nothing AndAlso TypeOf panel Is ACU Then
                    Dim acu = DirectCast(panel, ACU)

                    ' The argument is True here, where LockAllPanelDoors passes False; the waiting
                    ' logic that follows is identical.
                    acu.DoorArmedStatusAll(True) 'sends command
                    allRelocked = True
                    ' Every door is polled, with no limit on failures, using the shared
                    ' transactions list.
                    For Each door As Door In acu.Doors
                        Dim relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID, transactions)
                        If Not relocked Then
                            allRelocked = False
                        End If
                    Next
                End If
            End If
            If Not allRelocked AndAlso String.IsNullOrEmpty(customError) Then
                customError = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("DoorStatus", New With {.siteID = siteID, .panelID = panelID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/DoorRevertToTimeZoneAssigned/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanArm")>
        <HttpGet()>
        Function DoorRevertToTimeZoneAssigned(siteID As Guid, panelID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim relocked As Boolean
            ' Only sites belonging to the signed-in principal can be targeted.
            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))
            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim panel = site.Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, panelID))

                If panel IsNot Nothing AndAlso TypeOf panel Is ACU Then
                    Dim acu = DirectCast(panel, ACU)
                    Dim door = acu.Doors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    If door IsNot Nothing Then
                        ' The revert command is sent and then polled like the other single-door
                        ' commands.
                        door.RevertToTimeZoneAssigned()
                        ' Any transaction for the door dated at or after actionTime counts as the
                        ' answer, whatever kind of transaction it is.
                        relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                    Else
                        ' A door ID absent from the ACU gives the missing-details message.
                        customErrorMessage = RetrieveResource("MissingDoorStatusActionDetails")
                    End If
                End If
            End If
            If Not relocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If


            ' The outcome returns to the same panel view with the refresh interval kept.
            Return RedirectToAction("DoorStatus", New With {.siteID = siteID, .panelID = panelID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/EPlexDoorStatus/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        Public Function EPlexDoorStatus(Optional siteID As Guid? = Nothing, Optional doorGroupID As Guid? = Nothing, Optional refreshTimer As Double = 0, Optional errorMessage As String = Nothing) As ActionResult
            ' An anonymous caller gets the LogOn redirect.
            If User.Identity.IsAuthenticated Then
                Dim doorstatusVM As New EPlexDoorStatusViewModel()
                If siteID.HasValue AndAlso Not Object.Equals(siteID.Value, Guid.Empty) Then
                    doorstatusVM.SelectedSiteID = siteID.Value
                End If
                ' For ePlex doors the door group takes the place of the panel as the second
                ' selection; Guid.Empty again means no selection.
                If doorGroupID.HasValue AndAlso Not Object.Equals(doorGroupID.Value, Guid.Empty) Then
                    doorstatusVM.SelectedDoorGroupID = doorGroupID.Value
                End If
                doorstatusVM.RefreshTimer = refreshTimer
                ' Outcome text from the ePlex command actions arrives here and is shown as a
                ' model-level error.
                If Not String.IsNullOrEmpty(errorMessage) Then
                    ModelState.AddModelError("", errorMessage)
                End If
                Return View(doorstatusVM)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

        '
        ' POST: /Status/EPlexDoorStatus/
        <HttpPost()>
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        Function EPlexDoorStatus(collection As FormCollection) As ActionResult
            Dim doorstatusVM As New EPlexDoorStatusViewModel()
            TryUpdateModel(doorstatusVM, collection)
            ' RefreshSelectedDoorGroup is called on the bound model before either view is chosen.
            ' Unlike the POST DoorStatus, an Ajax request gets the partial even when no site is
            ' selected.
            doorstatusVM.RefreshSelectedDoorGroup()
            If Request.IsAjaxRequest Then
                Return Me.PartialView("PartialEPlexDoorStatus", doorstatusVM)
            Else
                Return View(doorstatusVM)
            End If
        End Function

        '
        ' GET: /Status/LockEPlexDoor
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanArm")>
        <HttpGet()>
        Function LockEPlexDoor(siteID As Guid, doorGroupID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim relocked As Boolean
            ' The site must be one of the principal's own Sites.
            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                ' ePlex doors are reached through the site's DoorGroups rather than through
                ' panels.
                Dim doorGroup = site.DoorGroups.FirstOrDefault(Function(x) Object.Equals(x.ID, doorGroupID))

                If doorGroup IsNot Nothing AndAlso TypeOf doorGroup Is DoorGroup Then
                    Dim door = doorGroup.AssignedDoors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    ' A door without a gateway is skipped with no message, which ends in the
                    ' pending text.
                    If door.HasGateway Then
                        ' Any exception from sending or polling is logged and replaced by the
                        ' general ePlex error. Because that sets a message, the pending text is
                        ' not added on top.
                        Try
                            door.Lock()
                            relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            customErrorMessage = RetrieveResource("EPlexActionGeneralError")
                        End Try
                    End If
                End If
            End If
            If Not relocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If


            ' Returns to the ePlex status page, keeping the door group in place of a panel.
            Return RedirectToAction("EPlexDoorStatus", New With {.siteID = siteID, .doorGroupID = doorGroupID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/UnlockEPlexDoor
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        Function UnlockEPlexDoor(siteID As Guid, doorGroupID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim relocked As Boolean
            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                ' The door group is resolved before the cut-off time is read; the order has no
                ' effect on the result.
                Dim doorGroup = site.DoorGroups.FirstOrDefault(Function(x) Object.Equals(x.ID, doorGroupID))
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))

                If doorGroup IsNot Nothing AndAlso TypeOf doorGroup Is DoorGroup Then
                    Dim door = doorGroup.AssignedDoors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    ' Doors without a gateway receive no command and no error.
                    If door.HasGateway Then
                        Try
                            door.Unlock()
                            ' Success means a transaction for the door appeared at or after
                            ' actionTime.
                            relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            ' The exception detail goes only to the log; the user sees the general
                            ' ePlex error text.
                            customErrorMessage = RetrieveResource("EPlexActionGeneralError")
                        End Try
                    End If
                End If
            End If
            If Not relocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If

            ' The ePlex status page reopens on the same site and door group.
            Return RedirectToAction("EPlexDoorStatus", New With {.siteID = siteID, .doorGroupID = doorGroupID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/PulseEPlexDoor
        <HttpGet()>
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanPulse")>
        Function PulseEPlexDoor(siteID As Guid, doorGroupID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim relocked As Boolean

            ' The site is taken only from the principal's Sites.
            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim doorGroup = site.DoorGroups.FirstOrDefault(Function(x) Object.Equals(x.ID, doorGroupID))

                If doorGroup IsNot Nothing AndAlso TypeOf doorGroup Is DoorGroup Then
                    Dim door = doorGroup.AssignedDoors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    If door.HasGateway Then
                        Try
                            ' Unlike PulseDoor, there is no poll between sending the pulse and the
                            ' wait.
                            door.Pulse()
                            ' The wait is the door's UnlockTime treated as seconds plus one
                            ' second. Example: UnlockTime 3 gives 3 * 1000 + 1000 = 4000 ms,
                            ' followed by up to 7.5 s of sleeping while polling.
                            Dim pulseUnlockTime As Integer = door.UnlockTime * 1000 + 1000
                            Threading.Thread.Sleep(pulseUnlockTime)
                            actionTime.AddMilliseconds(pulseUnlockTime)
                            relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            ' Exceptions from the pulse, the wait or the poll all map to the same
                            ' general ePlex error.
                            customErrorMessage = RetrieveResource("EPlexActionGeneralError")
                        End Try
                    End If
                End If
            End If
            If Not relocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("EPlexDoorStatus", New With {.siteID = siteID, .doorGroupID = doorGroupID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/SynchronizeEPlexDoor
        <HttpGet()>
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        Function SynchronizeEPlexDoor(siteID As Guid, doorGroupID As Guid, doorID As Guid, fullSync As Boolean, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            ' Success means any transaction for the door after the cut-off; resynched starts
            ' False.
            Dim resynched As Boolean

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim doorGroup = site.DoorGroups.FirstOrDefault(Function(x) Object.Equals(x.ID, doorGroupID))

                If doorGroup IsNot Nothing AndAlso TypeOf doorGroup Is DoorGroup Then
                    Dim door = doorGroup.AssignedDoors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    If door.HasGateway Then
                        Try
                            ' fullSync is passed straight from the query string to Sync.
                            door.Sync(fullSync)
                            ' A fixed 7 s wait comes before polling, so a sync request blocks for
                            ' at least 7 s and up to about 14.5 s of sleeping.
                            Dim actionDelay As Integer = 7000
                            Threading.Thread.Sleep(actionDelay)
                            actionTime.AddMilliseconds(actionDelay)
                            resynched = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            customErrorMessage = RetrieveResource("EPlexActionGeneralError")
                        End Try
                    End If
                End If
            End If
            If Not resynched AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                ' The sync actions report SyncRequestPending instead of StatusRequestPending when
                ' no answer is seen.
                customErrorMessage = RetrieveResource("SyncRequestPending")
            End If

            Return RedirectToAction("EPlexDoorStatus", New With {.siteID = siteID, .doorGroupID = doorGroupID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/SynchronizeEPlexDoorClock
        <HttpGet()>
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        Function SynchronizeEPlexDoorClock(siteID As Guid, doorGroupID As Guid, doorID As Guid, refreshTimer As Double) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim resynched As Boolean

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim doorGroup = site.DoorGroups.FirstOrDefault(Function(x) Object.Equals(x.ID, doorGroupID))

                If doorGroup IsNot Nothing AndAlso TypeOf doorGroup Is DoorGroup Then
                    Dim door = doorGroup.AssignedDoors.FirstOrDefault(Function(x) Object.Equals(x.ID, doorID))
                    If door.HasGateway Then
                        Try
                            ' A clock sync follows the same send, wait and poll pattern as the
                            ' full sync, with a shorter wait.
                            door.SyncClock()
                            ' A fixed 2 s wait gives at least 2 s and up to 9.5 s of sleeping per
                            ' request.
                            Dim actionDelay As Integer = 2000
                            Threading.Thread.Sleep(actionDelay)
                            actionTime.AddMilliseconds(actionDelay)
                            resynched = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            customErrorMessage = RetrieveResource("EPlexActionGeneralError")
                        End Try
                    End If
                End If
            End If
            If Not resynched AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                ' No answer within the polling window shows the sync-pending text, not an error.
                customErrorMessage = RetrieveResource("SyncRequestPending")
            End If

            Return RedirectToAction("EPlexDoorStatus", New With {.siteID = siteID, .doorGroupID = doorGroupID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/LockAllDoorGroupEPlexDoors/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanArm")>
        <HttpGet()>
        Function LockAllDoorGroupEPlexDoors(siteID As Guid, doorGroupID As Guid, Optional refreshTimer As Double = 0) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim allRelocked As Boolean
            ' The list is shared across every door's poll, so rows fetched for one door can
            ' confirm a later one without a new query.
            Dim transactions As New List(Of Transaction)

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim doorGroup = site.DoorGroups.FirstOrDefault(Function(x) Object.Equals(x.ID, doorGroupID))

                If doorGroup IsNot Nothing AndAlso TypeOf doorGroup Is DoorGroup Then
                    Dim dg = DirectCast(doorGroup, DoorGroup)
                    Try
                        ' One call sends the command for the whole group; the loop below only
                        ' waits for answers.
                        dg.EPlexArmedStatusAll(False) 'sends command(s)
                        Dim failedCount As Integer = 0
                        allRelocked = True
                        ' The loop variable is typed EPlexDoor, so each assigned door is converted
                        ' as it is read. A door of another type throws InvalidCastException, which
                        ' the Catch turns into the general ePlex error.
                        For Each door As EPlexDoor In dg.AssignedDoors
                            ' Doors without a gateway are skipped and do not affect allRelocked.
                            If door.HasGateway Then
                                Dim relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID, transactions)
                                If Not relocked Then
                                    allRelocked = False
                                    failedCount += 1
                                    ' The scan stops at the third door that does not answer. With
                                    ' failures on the first three doors it exits after about 22.5
                                    ' s of sleeping, and the remaining doors are never polled.
                                    ' allRelocked is already False by then.
                                    If failedCount > 2 Then
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        ' An exception anywhere in the command or the polling replaces the pending
                        ' text with the general ePlex error.
                        customErrorMessage = RetrieveResource("EPlexActionGeneralError")
                    End Try
                End If
            End If
            If Not allRelocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("EPlexDoorStatus", New With {.siteID = siteID, .doorGroupID = doorGroupID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/UnlockAllDoorGroupEPlexDoors/
        <GeneralAccessDeniedAuthorize(Roles:="View-DoorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        Function UnlockAllDoorGroupEPlexDoors(siteID As Guid, doorGroupID As Guid, Optional refreshTimer As Double = 0) As ActionResult
            Dim customErrorMessage As String = String.Empty
            Dim allRelocked As Boolean
            ' The shared list plays the same role as in the lock-all action.
            Dim transactions As New List(Of Transaction)

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim doorGroup = site.DoorGroups.FirstOrDefault(Function(x) Object.Equals(x.ID, doorGroupID))

                If doorGroup IsNot Nothing AndAlso TypeOf doorGroup Is DoorGroup Then
                    Dim dg = DirectCast(doorGroup, DoorGroup)
                    Try
                        ' True here, where LockAllDoorGroupEPlexDoors passes False; the polling
                        ' and the three-failure limit are the same.
                        dg.EPlexArmedStatusAll(True) 'sends command
                        Dim failedCount As Integer = 0
                        allRelocked = True
                        For Each door As EPlexDoor In dg.AssignedDoors
                            If door.HasGateway Then
                                Dim relocked = GetTransactionForDeviceAfterAction(actionTime, siteID, door.ID, transactions)
                                If Not relocked Then
                                    allRelocked = False
                                    failedCount += 1
                                    ' Reaching three failed doors ends polling; untested doors
                                    ' count neither as answered nor as failed.
                                    If failedCount > 2 Then
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        customErrorMessage = RetrieveResource("EPlexActionGeneralError")
                    End Try
                End If
            End If
            If Not allRelocked AndAlso String.IsNullOrEmpty(customErrorMessage) Then
                customErrorMessage = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("EPlexDoorStatus", New With {.siteID = siteID, .doorGroupID = doorGroupID, .refreshTimer = refreshTimer, .errorMessage = customErrorMessage})
        End Function

        '
        ' GET: /Status/FloorStatus/
        <GeneralAccessDeniedAuthorize(Roles:="View-FloorStatus")>
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        Public Function FloorStatus(Optional siteID As Guid? = Nothing, Optional bankID As Guid? = Nothing, Optional ecuID As Guid? = Nothing, Optional refreshTimer As Double = 0, Optional errorMessage As String = Nothing) As ActionResult
            If User.Identity.IsAuthenticated Then
                Dim floorstatusVM As New FloorStatusViewModel()
                ' Guid.Empty is ignored, as on the door pages. The bank, not a panel, is the
                ' second selection here.
                If siteID.HasValue AndAlso Not Object.Equals(siteID.Value, Guid.Empty) Then
                    floorstatusVM.SelectedSiteID = siteID.Value
                End If
                If bankID.HasValue AndAlso Not Object.Equals(bankID.Value, Guid.Empty) Then
                    floorstatusVM.SelectedBankID = bankID.Value
                End If
                floorstatusVM.RefreshTimer = refreshTimer
                ' Unlike DoorStatus, floor statuses are refreshed on the server during the GET as
                ' well as on the POST.
                floorstatusVM.RefreshFloorStatuses()
                If Not String.IsNullOrEmpty(errorMessage) Then
                    ' Outcome text from the floor command actions is shown as a model-level error.
                    ModelState.AddModelError("", errorMessage)
                End If
                Return View(floorstatusVM)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

        '
        ' POST: /Status/FloorStatus/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <HttpPost()>
        <GeneralAccessDeniedAuthorize(Roles:="View-FloorStatus")>
        Function FloorStatus(collection As FormCollection) As ActionResult
            Dim floorstatusVM As New FloorStatusViewModel()
            ' Binding problems go to ModelState; the statuses are refreshed whether or not binding
            ' succeeded.
            TryUpdateModel(floorstatusVM, collection)
            floorstatusVM.RefreshFloorStatuses()

            If Request.IsAjaxRequest Then
                ' An Ajax refresh gets only the partial floor block, even without a selected site.
                Return Me.PartialView("PartialFloorStatus", floorstatusVM)
            Else
                Return View(floorstatusVM)
            End If
        End Function

        '
        ' GET: /Status/SecureFloor/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-FloorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanArm")>
        <HttpGet()>
        Function SecureFloor(siteID As Guid, bankID As Guid, floorID As Guid, refreshTimer As Double) As ActionResult
            ' customError is never assigned before the final check, so the pending text is the
            ' only message this action can produce.
            Dim customError As String = Nothing
            Dim secured As Boolean

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                ' Floors are reached through the site's Banks.
                Dim bank = site.Banks.FirstOrDefault(Function(x) Object.Equals(x.ID, bankID))

                If bank IsNot Nothing AndAlso TypeOf bank Is Bank Then
                    Dim floor = bank.Floors.FirstOrDefault(Function(x) Object.Equals(x.ID, floorID))
                    ' The floor is secured first, and then its own ID is polled as the device.
                    floor.Secure()
                    secured = GetTransactionForDeviceAfterAction(actionTime, siteID, floor.ID)
                End If
            End If
            If Not secured AndAlso String.IsNullOrEmpty(customError) Then
                customError = RetrieveResource("StatusRequestPending")
            End If

            ' The redirect keeps site, bank and refresh interval; the floor ID is not passed back.
            Return RedirectToAction("FloorStatus", New With {.siteID = siteID, .bankID = bankID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/UnsecureFloor/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-FloorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        Function UnsecureFloor(siteID As Guid, bankID As Guid, floorID As Guid, refreshTimer As Double) As ActionResult
            ' As in SecureFloor, the pending text is the only possible message here.
            Dim customError As String = Nothing
            Dim unsecured As Boolean

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim bank = site.Banks.FirstOrDefault(Function(x) Object.Equals(x.ID, bankID))

                If bank IsNot Nothing AndAlso TypeOf bank Is Bank Then
                    Dim floor = bank.Floors.FirstOrDefault(Function(x) Object.Equals(x.ID, floorID))
                    ' Unsecure is sent and then polled in the same way as Secure.
                    floor.Unsecure()
                    unsecured = GetTransactionForDeviceAfterAction(actionTime, siteID, floor.ID)
                End If
            End If
            If Not unsecured AndAlso String.IsNullOrEmpty(customError) Then
                customError = RetrieveResource("StatusRequestPending")
            End If

            ' The floor page reopens on the same bank.
            Return RedirectToAction("FloorStatus", New With {.siteID = siteID, .bankID = bankID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/FloorTimedUnlock/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-FloorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        Function FloorTimedUnlock(siteID As Guid, bankID As Guid, floorID As Guid, refreshTimer As Double, timedUnlockValue As Double) As ActionResult
            Dim customError As String = Nothing
            Dim retransmitted As Boolean

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim bank = site.Banks.FirstOrDefault(Function(x) Object.Equals(x.ID, bankID))

                ' floor is Nothing whenever bank is, so the combined check below catches a missing
                ' bank and a missing floor alike.
                Dim floor = If(bank IsNot Nothing,
                           bank.Floors.FirstOrDefault(Function(x) Object.Equals(x.ID, floorID)),
                           Nothing)

                If bank IsNot Nothing AndAlso floor IsNot Nothing Then
                    Try
                        ' CInt rounds ties to even, for example 2.5 to 2. Only
                        ' InvalidOperationException is mapped to the invalid unlock time message.
                        floor.TimedUnlock(CInt(timedUnlockValue))
                        retransmitted = GetTransactionForDeviceAfterAction(actionTime, siteID, floor.ID)
                    Catch ex As InvalidOperationException
                        customError = RetrieveResource("WebInvalidUnlockTime")
                    End Try
                Else 'missing bank & floor specifics
                    ' Floor actions use MissingFloorStatusActionDetails, where the door actions
                    ' use MissingDoorStatusActionDetails.
                    customError = RetrieveResource("MissingFloorStatusActionDetails")
                End If
            Else 'missing site
                customError = RetrieveResource("MissingFloorStatusActionDetails")
            End If
            ' The pending text is added only when no answer was seen and no other message was set.
            If Not retransmitted AndAlso String.IsNullOrEmpty(customError) Then
                'no error, but no response from device... Status Request Pending
                customError = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("FloorStatus", New With {.siteID = siteID, .bankID = bankID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/SecureAllBankFloors/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-FloorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanArm")>
        <HttpGet()>
        Function SecureAllBankFloors(siteID As Guid, bankID As Guid, Optional refreshTimer As Double = 0) As ActionResult
            Dim customError As String = Nothing
            ' bankSecured starts False, so an unknown site or bank ends with the pending text.
            Dim bankSecured As Boolean
            Dim transactions As New List(Of Transaction)

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim bank = site.Banks.FirstOrDefault(Function(x) Object.Equals(x.ID, bankID))

                If bank IsNot Nothing Then
                    ' Every ECU of the bank receives SecureAll(True) before any floor is polled,
                    ' so all floors are judged against the one cut-off taken earlier.
                    For Each ecu As ECU In bank.ECUs
                        ecu.SecureAll(True)
                    Next
                    Dim failedCount As Integer = 0
                    bankSecured = True
                    ' Floors share one transaction list, so rows fetched for one floor can confirm
                    ' later floors without another query.
                    For Each floor As Floor In bank.Floors
                        Dim floorSecured = GetTransactionForDeviceAfterAction(actionTime, siteID, floor.ID, transactions)

                        If Not floorSecured Then
                            bankSecured = False
                            failedCount += 1
                            ' The loop exits when failedCount reaches 3. Example: the first three
                            ' floors silent means about 22.5 s of sleeping, after which the rest
                            ' are not checked.
                            If failedCount > 2 Then
                                'After two retries just give up
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            If Not bankSecured AndAlso String.IsNullOrEmpty(customError) Then
                customError = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("FloorStatus", New With {.siteID = siteID, .bankID = bankID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/UnsecureAllBankFloors/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-FloorStatus")>
        <GeneralAccessDeniedAuthorize(Roles:="CanDisarm")>
        <HttpGet()>
        Function UnsecureAllBankFloors(siteID As Guid, bankID As Guid, Optional refreshTimer As Double = 0) As ActionResult
            Dim customError As String = Nothing
            ' Starts False for the same reason as in SecureAllBankFloors.
            Dim bankUnsecured As Boolean
            Dim transactions As New List(Of Transaction)

            Dim site = DirectCast(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))

            If site IsNot Nothing Then
                Dim newestSiteTransactionTime = TransactionList.RetrieveNewestSiteTransactionTime(siteID)
                Dim actionTime = If(newestSiteTransactionTime = DateTime.MinValue, Now, newestSiteTransactionTime.AddSeconds(1))
                Dim bank = site.Banks.FirstOrDefault(Function(x) Object.Equals(x.ID, bankID))

                If bank IsNot Nothing Then
                    For Each ecu As ECU In bank.ECUs
                        ' Passing False to SecureAll is what unsecures; every ECU is sent the
                        ' command before any polling.
                        ecu.SecureAll(False)
                    Next
                    Dim failedCount As Integer = 0
                    bankUnsecured = True
                    ' Polling and the three-failure limit are the same as for securing.
                    For Each floor As Floor In bank.Floors
                        Dim floorUnsecured = GetTransactionForDeviceAfterAction(actionTime, siteID, floor.ID, transactions)

                        If Not floorUnsecured Then
                            bankUnsecured = False
                            failedCount += 1
                            If failedCount > 2 Then
                                'After two retries just give up
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            If Not bankUnsecured AndAlso String.IsNullOrEmpty(customError) Then
                customError = RetrieveResource("StatusRequestPending")
            End If

            Return RedirectToAction("FloorStatus", New With {.siteID = siteID, .bankID = bankID, .refreshTimer = refreshTimer, .errorMessage = customError})
        End Function

        '
        ' GET: /Status/OnlineTransactions/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-OnlineTransactions")>
        Function OnlineTransactions(Optional siteID As Guid? = Nothing) As ActionResult
            If User.Identity.IsAuthenticated Then
                Dim transactionVM As New OnlineTransactionsViewModel()
                ' Only a non-empty site ID preselects a site. This page takes no refresh interval
                ' or error message.
                If siteID.HasValue AndAlso Not Object.Equals(siteID.Value, Guid.Empty) Then
                    transactionVM.SelectedSiteID = siteID.Value
                End If
                Return View(transactionVM)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

        '
        ' POST: /Status/OnlineTransactions/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-OnlineTransactions")>
        <HttpPost()>
        Function OnlineTransactions(collection As FormCollection) As ActionResult
            Dim transactionVM As New OnlineTransactionsViewModel()
            TryUpdateModel(transactionVM, (collection))
            ' A post that resolves no site is redirected to the GET. Otherwise the partial is
            ' returned whether or not the request is Ajax.
            If transactionVM.SelectedSite Is Nothing Then
                Return RedirectToAction("OnlineTransactions")
            End If
            Return Me.PartialView("PartialOnlineTransactions", transactionVM)
        End Function

        '
        ' GET: /Status/ViewTransactionDetails/
        <ValvivioAuthorize(Roles:="IsWebEnabled")>
        <GeneralAccessDeniedAuthorize(Roles:="View-OnlineTransactions")>
        <HttpGet()>
        Function ViewTransactionDetails(transID As Guid) As ActionResult
            ' The view model is built from transID alone.
            Dim transactionVM As New TransactionViewModel(transID)

            Return View(transactionVM)
        End Function

        '
        ' GET: /Status/LockDown/
        <HttpGet()>
        Function LockDown(Optional siteID As Guid? = Nothing, Optional ByVal errorMessage As String = Nothing) As ActionResult
            If User.Identity.IsAuthenticated Then
                Dim lockdownVM As New LockDownViewModel()
                ' Panels and door statuses are refreshed only when a real site ID is supplied;
                ' otherwise the view gets an unrefreshed model.
                If siteID.HasValue AndAlso Not Object.Equals(siteID.Value, Guid.Empty) Then
                    lockdownVM.SelectedSiteID = siteID.Value
                    Me.refreshLockdownItems(lockdownVM)
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    ModelState.AddModelError("", errorMessage)
                End If
                ' The view name is given explicitly so that the same LockDown view is used here
                ' and by the POST.
                Return View("LockDown", lockdownVM)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

        '
        ' POST: /Status/LockDown/
        <HttpPost()>
        Function LockDown(collection As FormCollection) As ActionResult

            Dim vm As New LockDownViewModel()
            TryUpdateModel(vm, (collection))
            ' Only the value "true", in any letter case, runs the lockdown. Any other value,
            ' including empty, just re-reads the statuses.
            If String.Compare(vm.EnableLockdown, "true", True) = 0 Then
                'Perform Lockdown
                Try
                    ' DoLockdown returns a keyed collection of errors. Each one is added to
                    ' ModelState under its own key with its Message, so field-level keys can show
                    ' beside matching inputs.
                    Dim errors = vm.DoLockdown()
                    If errors.Count > 0 Then
                        For Each key In errors.Keys
                            ModelState.AddModelError(key, errors(key).Message)
                        Next
                    End If
                Catch ex As Exception
                    ' The full exception and the current time go to the log. The user sees only
                    ' the LockdownError resource text.
                    ErrorManagement.LogError(String.Format("Problem preforming lockdown at {0}: {1}{2}", Now.ToString(), Environment.NewLine, ex.ToString()))
                    ModelState.AddModelError("", RetrieveResource("LockdownError"))
                End Try
            Else
                'Status refresh - keep the names the same as partial display items
                Me.refreshLockdownItems(vm)
            End If
            ' MVC input helpers render a posted value from ModelState ahead of the model, so the
            ' checkbox would come back checked unless this entry is removed as well as the
            ' property being reset.
            ModelState.Remove("EnableLockdown") 'MUST REMOVE this to reset the checkbox!
            vm.EnableLockdown = False
            ' The view is rendered directly rather than redirected, so the errors gathered in
            ' ModelState reach the page.
            Return View(vm)
        End Function

        '
        ' GET: /Status/RefreshLockdown/
        <HttpGet()>
        Function RefreshLockdown(siteID As Guid, selectedTab As String) As Object
            ' Returns only the LockdownStatus partial, with the selected tab carried into the
            ' model. The method is typed As Object, but both paths return an ActionResult.
            If User.Identity.IsAuthenticated Then
                Dim lockdownVM As New LockDownViewModel()
                lockdownVM.SelectedTab = selectedTab
                lockdownVM.SelectedSiteID = siteID
                Me.refreshLockdownItems(lockdownVM)
                Return PartialView("LockdownStatus", lockdownVM)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

        ''' <summary>
        ''' Used by both LockDown actions and RefreshLockdown. For a selected site it refreshes the
        ''' panels, then each assigned door of each door group, one at a time. It does nothing when
        ''' SelectedSiteID is Guid.Empty.
        ''' </summary>
        Private Sub refreshLockdownItems(lockdownVM As LockDownViewModel)

            If Not Object.Equals(lockdownVM.SelectedSiteID, Guid.Empty) Then
                lockdownVM.SelectedSite.RefreshPanels()
                For Each dg As DoorGroup In lockdownVM.SelectedSite.DoorGroups
                    For Each door In dg.AssignedDoors
                        door.RefreshStatus()
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Polls stored transactions until one for deviceID dated at or after actionPerformedTime
        ''' appears, then returns True; after five attempts it returns False. The transaction's kind
        ''' is not checked. Callers that pass the same previousTransactions list for several devices
        ''' reuse the rows already fetched, and rows added here stay in the caller's list.
        ''' </summary>
        Function GetTransactionForDeviceAfterAction(actionPerformedTime As DateTime, siteID As Guid, deviceID As Guid, Optional previousTransactions As List(Of Transaction) = Nothing) As Boolean
            Dim transactionRetrieved As Boolean = False
            ' Without a caller's list, a local one is created and discarded, so single-device
            ' callers query the store on every call.
            If previousTransactions Is Nothing Then previousTransactions = New List(Of Transaction)

            ' Each attempt that finds nothing is followed by a 1.5 s sleep, including the last
            ' one. A device that never answers costs 7.5 s of sleeping plus five store queries.
            For x = 1 To 5 'try for 5x1.5=7.5 seconds
                ' The query is deferred, so each Count runs it against the list as it stands at
                ' that moment; rows added below are seen by the second check.
                Dim transactionsAfterAction = (From t As Transaction In previousTransactions
                                               Where t.Device_ID = deviceID AndAlso t.Date >= actionPerformedTime
                                               Select t)

                If Not transactionsAfterAction.Count > 0 Then 'Retrieve Transaction if not already stored
                    ' Fetches from the cut-off up to one day past the web server's current time,
                    ' so rows dated ahead of this server's clock are still included. Rows are
                    ' appended, not merged, so repeated attempts can add copies of rows already
                    ' present; only whether a match exists matters.
                    previousTransactions.AddRange(TransactionList.RetrieveSiteTransactions(siteID, actionPerformedTime, Now.AddDays(1)))

                    transactionsAfterAction = (From t As Transaction In previousTransactions
                                               Where t.Device_ID = deviceID AndAlso t.Date >= actionPerformedTime
                                               Select t)
                End If
                ' Any matching row ends polling at once, without a further sleep.
                If transactionsAfterAction.Count > 0 Then
                    'last command relocked the device
                    transactionRetrieved = True
                    Exit For
                End If
                'check again
                Threading.Thread.Sleep(1500)
            Next

            ' Exceptions from the retrieval calls are not caught here and reach the calling
            ' action; False means only that no matching row appeared in time.
            Return transactionRetrieved
        End Function

    End Class
End Namespace
