' Serves the pages for viewing and editing group access levels of three kinds: door groups by
' panel, EPlex groups by door group, and elevator groups by bank. Each kind follows the same flow.
' A GET action builds a view model from optional IDs in the query string. A POST rebinds the model
' from the form and returns either a partial or the full page. An Apply action binds the form,
' calls ApplyProperties, saves through the selected site's access-level collection and redirects
' back with the same selection. A concurrency failure is handled by a retry before the page is
' shown again.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports System.Web.Security.AntiXss
Imports BaseClassLibrary
Imports System.Web.Mvc.LinqToSql
Imports Valvivio
Imports Valvivio.RepositoryPattern
Imports AuroraWeb.HtmlHelpers

Namespace AuroraWeb
''' <summary>
''' These filters apply to every action below, on top of each action's own
''' GeneralAccessDeniedAuthorize. The GET overloads of the Apply actions have no filter of their
''' own, so these are the only ones on them.
''' </summary>
<ErrorHandlerLogging()>
<ValvivioAuthorize(Roles:="IsWebEnabled")>
<ValvivioAuthorize(Roles:="View-GroupAccessLevels, Edit-GroupAccessLevels")>
Public Class GroupAccessLevelsController
    Inherits System.Web.Mvc.Controller


    ' GET: /Admin/DoorGroupAccessLevels/

    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    Function DoorGroupAccessLevels(Optional siteID As Guid? = Nothing,
                              Optional groupID As Guid? = Nothing,
                              Optional panelID As Guid? = Nothing) As ActionResult
        ' Anonymous users are redirected to LogOn on the Account controller instead of being given
        ' the page.
        If User.Identity.IsAuthenticated Then
            Dim grpViewModel As New DoorGroupAccessControlViewModel

            ' Each ID is copied only when it is supplied and not Guid.Empty. If siteID is Nothing
            ' or Guid.Empty, SelectedSiteID keeps whatever value the new view model starts with.
            If siteID.HasValue AndAlso Not siteID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedSiteID = siteID.Value
            End If

            If groupID.HasValue AndAlso Not groupID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedGroupID = groupID.Value
            End If

            If panelID.HasValue AndAlso Not panelID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedPanelID = panelID.Value
            End If
            ' Renders the view named after the action, DoorGroupAccessLevels, with the selection
            ' filled in.
            Return View(grpViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    ''' <summary>
    ''' The POST overload redraws the page from whatever the form currently holds, for example after
    ''' the user changes the site or group selection. It does not save anything.
    ''' </summary>
    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    <HttpPost()>
    Function DoorGroupAccessLevels(collection As FormCollection) As ActionResult
        Dim grpViewModel As New DoorGroupAccessControlViewModel
        ' TryUpdateModel records binding failures in ModelState instead of throwing. Its Boolean
        ' result is ignored, so the view is rendered either way.
        TryUpdateModel(grpViewModel, collection)
        ' Ajax requests get only the PartialGroupAccessLevels fragment, and normal posts get the
        ' whole page. The door, EPlex and elevator POSTs all name this same partial with their own
        ' view-model types.
        If Request.IsAjaxRequest Then
            Return PartialView("PartialGroupAccessLevels", grpViewModel)
        Else
            Return View(grpViewModel)
        End If
    End Function

    ''' <summary>
    ''' Only users holding Edit-GroupAccessLevels reach the save path. Viewing needs only
    ''' View-GroupAccessLevels.
    ''' </summary>
    <GeneralAccessDeniedAuthorize(Roles:="Edit-GroupAccessLevels")>
    <HttpPost()>
    Function ApplyDoorGroupAccessLevelSettings(collection As FormCollection) As ActionResult
        Dim grpViewModel As New DoorGroupAccessControlViewModel
        TryUpdateModel(grpViewModel, collection)

        ' ApplyProperties returns property names mapped to ValidationException. Each entry is
        ' added to ModelState under the same key so the message shows beside its field. Because
        ' binding runs first, the ModelState.IsValid check below covers both binding errors and
        ' these errors.
        Dim errorDictionary As Dictionary(Of String, ValidationException) = grpViewModel.ApplyProperties
        If errorDictionary.Count > 0 Then
            For Each itm As String In errorDictionary.Keys
                ModelState.AddModelError(itm, errorDictionary(itm).Message)
            Next
        End If

        If ModelState.IsValid Then
            Try
                'If the model state is valid then save, and redirect to the index view
                grpViewModel.SelectedSite.DoorGroupAccessLevels.Save()
                ' The anonymous object carries siteID, groupID and panelID as route values, so the
                ' GET action rebuilds the same selection. Redirecting after a successful POST
                ' means a browser reload does not resubmit the form.
                Return RedirectToAction("DoorGroupAccessLevels", New With {.siteID = grpViewModel.SelectedSiteID, .groupID = grpViewModel.SelectedGroupID, .panelID = grpViewModel.SelectedPanelID})
            Catch ex As ValidationException
                ' The empty key makes this a model-level error rather than a field error. The
                ' named view is rendered again so the user's input is kept.
                ModelState.AddModelError("", ex.Message)
                Return View("DoorGroupAccessLevels", grpViewModel)
            Catch ex As ValvivioConcurrencyException
                ' On a concurrency conflict the collection is reloaded with Refresh(False), and
                ' ApplyProperties puts the user's form values onto the fresh data. The save is
                ' tried again only if that produced no errors. Any failure in this retry is logged
                ' and reported as the ProblemSaving resource text.
                Try
                    grpViewModel.SelectedSite.DoorGroupAccessLevels.Refresh(False)
                    errorDictionary = grpViewModel.ApplyProperties
                    If errorDictionary.Count > 0 Then
                        For Each itm As String In errorDictionary.Keys
                            ModelState.AddModelError(itm, errorDictionary(itm).Message)
                        Next
                    End If
                    If errorDictionary.Count = 0 Then
                        grpViewModel.SelectedSite.DoorGroupAccessLevels.Save()
                    End If
                Catch exx As Exception
                    ErrorManagement.LogError(exx.ToString)
                    ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                End Try
                ' Whether or not the retry saved, this path shows the page again instead of
                ' redirecting.
                Return View("DoorGroupAccessLevels", grpViewModel)
            Catch ex As Exception
                ' Any other exception is logged in full, and the user sees only the generic
                ' ProblemSaving message.
                ErrorManagement.LogError(ex.ToString)
                ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                Return View("DoorGroupAccessLevels", grpViewModel)
            End Try
        Else
            ' The view name is given explicitly because it differs from this action's name.
            Return View("DoorGroupAccessLevels", grpViewModel)
        End If
    End Function

    ''' <summary>
    ''' A GET on the Apply URL saves nothing. It redirects to the index with no selection, so the
    ''' route values on the redirect are empty.
    ''' </summary>
    <HttpGet()>
    Function ApplyDoorGroupAccessLevelSettings() As ActionResult
        Return RedirectToAction("DoorGroupAccessLevels")
    End Function

    ' GET: /Admin/DoorGroupAccessLevelsDetails/

    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    Function DoorGroupAccessLevelsDetails(siteID As Guid, groupID As Guid) As ActionResult
        ' Both parameters are non-nullable Guid, so MVC binding fails with an error if either is
        ' missing rather than reaching this body. Guid.Empty is still accepted and leaves that
        ' selection unset.
        If User.Identity.IsAuthenticated Then
            Dim grpViewModel As New DoorGroupAccessControlViewModel

            If Not siteID.Equals(Guid.Empty) Then
                grpViewModel.SelectedSiteID = siteID
            End If

            If Not groupID.Equals(Guid.Empty) Then
                grpViewModel.SelectedGroupID = groupID
            End If

            Return View(grpViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    ''' <summary>
    ''' Builds the same selection as the main GET but returns only the DoorGroupAccessLevelsGrid
    ''' partial, so a client can redraw the grid without reloading the page.
    ''' </summary>
    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    <HttpGet()>
    Function RefreshDoorGroupAccessLevels(Optional siteID As Guid? = Nothing,
                              Optional groupID As Guid? = Nothing,
                              Optional panelID As Guid? = Nothing) As ActionResult
        If User.Identity.IsAuthenticated Then
            Dim grpViewModel As New DoorGroupAccessControlViewModel

            If siteID.HasValue AndAlso Not siteID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedSiteID = siteID.Value
            End If

            If groupID.HasValue AndAlso Not groupID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedGroupID = groupID.Value
            End If

            If panelID.HasValue AndAlso Not panelID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedPanelID = panelID.Value
            End If
            Return PartialView("DoorGroupAccessLevelsGrid", grpViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function
#Region "EPlex"
    ''' <summary>
    ''' Matches the door-group GET, using EPlexGroupAccessControlViewModel and a doorGroupID in
    ''' place of panelID.
    ''' </summary>
    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    Function EPlexGroupAccessLevels(Optional siteID As Guid? = Nothing,
                              Optional groupID As Guid? = Nothing,
                              Optional doorGroupID As Guid? = Nothing) As ActionResult
        If User.Identity.IsAuthenticated Then
            Dim grpViewModel As New EPlexGroupAccessControlViewModel

            If siteID.HasValue AndAlso Not siteID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedSiteID = siteID.Value
            End If

            If groupID.HasValue AndAlso Not groupID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedGroupID = groupID.Value
            End If

            If doorGroupID.HasValue AndAlso Not doorGroupID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedDoorGroupID = doorGroupID.Value
            End If
            Return View(grpViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")>
    <HttpPost()>
    Function EPlexGroupAccessLevels(collection As FormCollection) As ActionResult
        Dim grpViewModel As New EPlexGroupAccessControlViewModel
        ' As with the door POST, binding errors are not checked here, and nothing is saved.
        TryUpdateModel(grpViewModel, collection)
        If Request.IsAjaxRequest Then
            Return PartialView("PartialGroupAccessLevels", grpViewModel)
        Else
            Return View(grpViewModel)
        End If
    End Function

    <GeneralAccessDeniedAuthorize(Roles:="Edit-GroupAccessLevels")>
    <HttpPost()>
    Function ApplyEPlexGroupAccessLevelSettings(collection As FormCollection) As ActionResult
        Dim grpViewModel As New EPlexGroupAccessControlViewModel
        TryUpdateModel(grpViewModel, collection)

        ' Field errors from ApplyProperties go into ModelState before the validity check, as in
        ' the door path.
        Dim errorDictionary As Dictionary(Of String, ValidationException) = grpViewModel.ApplyProperties
        If errorDictionary.Count > 0 Then
            For Each itm As String In errorDictionary.Keys
                ModelState.AddModelError(itm, errorDictionary(itm).Message)
            Next
        End If

        If ModelState.IsValid Then
            Try
                'If the model state is valid then save, and redirect to the index view
                grpViewModel.SelectedSite.EPlexGroupAccessLevels.Save()
                ' The redirect carries doorGroupID so that EPlexGroupAccessLevels restores the
                ' chosen door group.
                Return RedirectToAction("EPlexGroupAccessLevels", New With {.siteID = grpViewModel.SelectedSiteID, .groupID = grpViewModel.SelectedGroupID, .doorGroupID = grpViewModel.SelectedDoorGroupID})
            Catch ex As ValidationException
                ModelState.AddModelError("", ex.Message)
                Return View("EPlexGroupAccessLevels", grpViewModel)
            Catch ex As ValvivioConcurrencyException
                Try
                    ' Same retry as the door path, on EPlexGroupAccessLevels: reload without
                    ' Refresh(False) discarding the user's input, reapply the form values, then
                    ' save only if ApplyProperties reported no errors.
                    grpViewModel.SelectedSite.EPlexGroupAccessLevels.Refresh(False)
                    errorDictionary = grpViewModel.ApplyProperties
                    If errorDictionary.Count > 0 Then
                        For Each itm As String In errorDictionary.Keys
                            ModelState.AddModelError(itm, errorDictionary(itm).Message)
                        Next
                    End If
                    If errorDictionary.Count = 0 Then
                        grpViewModel.SelectedSite.EPlexGroupAccessLevels.Save()
                    End If
                Catch exx As Exception
                    ErrorManagement.LogError(exx.ToString)
                    ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                End Try
                ' After the retry the page is shown again, together with any messages added above.
                Return View("EPlexGroupAccessLevels", grpViewModel)
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                Return View("EPlexGroupAccessLevels", grpViewModel)
            End Try
        Else
            Return View("EPlexGroupAccessLevels", grpViewModel)
        End If
    End Function

    <HttpGet()>
    Function ApplyEPlexGroupAccessLevelSettings() As ActionResult
        ' Redirects to the EPlex index with no route values.
        Return RedirectToAction("EPlexGroupAccessLevels")
    End Function

    ' GET: /Admin/EPlexGroupAccessLevelsDetails/

    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    Function EPlexGroupAccessLevelsDetails(siteID As Guid, groupID As Guid) As ActionResult
        ' As in the door details action, anonymous users go to LogOn, and only non-empty IDs are
        ' copied into the model.
        If User.Identity.IsAuthenticated Then
            Dim grpViewModel As New EPlexGroupAccessControlViewModel

            If Not siteID.Equals(Guid.Empty) Then
                grpViewModel.SelectedSiteID = siteID
            End If

            If Not groupID.Equals(Guid.Empty) Then
                grpViewModel.SelectedGroupID = groupID
            End If

            Return View(grpViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    ''' <summary>
    ''' Returns only the EPlexGroupAccessLevelsGrid partial for the selection given, with empty or
    ''' missing IDs ignored.
    ''' </summary>
    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    <HttpGet()>
    Function RefreshEPlexGroupAccessLevels(Optional siteID As Guid? = Nothing,
                              Optional groupID As Guid? = Nothing,
                              Optional doorGroupID As Guid? = Nothing) As ActionResult
        If User.Identity.IsAuthenticated Then
            Dim grpViewModel As New EPlexGroupAccessControlViewModel

            If siteID.HasValue AndAlso Not siteID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedSiteID = siteID.Value
            End If

            If groupID.HasValue AndAlso Not groupID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedGroupID = groupID.Value
            End If

            If doorGroupID.HasValue AndAlso Not doorGroupID.Value.Equals(Guid.Empty) Then
                grpViewModel.SelectedDoorGroupID = doorGroupID.Value
            End If
            Return PartialView("EPlexGroupAccessLevelsGrid", grpViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function
#End Region
#Region "Elevators"
    ' GET: /Admin/ElevatorGroupAccessLevels/

    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    Function ElevatorGroupAccessLevels(Optional siteID As Guid? = Nothing,
                              Optional groupID As Guid? = Nothing,
                              Optional bankID As Guid? = Nothing) As ActionResult
        ' Matches the door-group GET, using ElevatorGroupAccessControlViewModel and a bankID in
        ' place of panelID.
        If User.Identity.IsAuthenticated Then
            Dim eleViewModel As New ElevatorGroupAccessControlViewModel

            If siteID.HasValue AndAlso Not siteID.Value.Equals(Guid.Empty) Then
                eleViewModel.SelectedSiteID = siteID.Value
            End If

            If groupID.HasValue AndAlso Not groupID.Value.Equals(Guid.Empty) Then
                eleViewModel.SelectedGroupID = groupID.Value
            End If

            If bankID.HasValue AndAlso Not bankID.Value.Equals(Guid.Empty) Then
                eleViewModel.SelectedBankID = bankID.Value
            End If
            Return View(eleViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    <HttpPost()>
    Function ElevatorGroupAccessLevels(collection As FormCollection) As ActionResult
        Dim eleViewModel As New ElevatorGroupAccessControlViewModel
        TryUpdateModel(eleViewModel, collection)
        ' Elevator POSTs use the same PartialGroupAccessLevels name for Ajax responses.
        If Request.IsAjaxRequest Then
            Return PartialView("PartialGroupAccessLevels", eleViewModel)
        Else
            Return View(eleViewModel)
        End If
    End Function

    <GeneralAccessDeniedAuthorize(Roles:="Edit-GroupAccessLevels")>
    <HttpPost()>
    Function ApplyElevatorGroupAccessLevelSettings(collection As FormCollection) As ActionResult
        Dim eleViewModel As New ElevatorGroupAccessControlViewModel
        TryUpdateModel(eleViewModel, collection)

        ' Same error handling as the other kinds: each ApplyProperties failure becomes a
        ' ModelState error keyed by its property name.
        Dim errorDictionary As Dictionary(Of String, ValidationException) = eleViewModel.ApplyProperties
        If errorDictionary.Count > 0 Then
            For Each itm As String In errorDictionary.Keys
                ModelState.AddModelError(itm, errorDictionary(itm).Message)
            Next
        End If

        If ModelState.IsValid Then
            Try
                'If the model state is valid then save, and redirect to the index view
                eleViewModel.SelectedSite.ElevatorGroupAccessLevels.Save()
                ' The redirect carries bankID so the elevator page reopens on the same bank.
                Return RedirectToAction("ElevatorGroupAccessLevels", New With {.siteID = eleViewModel.SelectedSiteID, .groupID = eleViewModel.SelectedGroupID, .bankID = eleViewModel.SelectedBankID})
            Catch ex As ValidationException
                ModelState.AddModelError("", ex.Message)
                Return View("ElevatorGroupAccessLevels", eleViewModel)
            Catch ex As ValvivioConcurrencyException
                ' Here the concurrency path has no Refresh and no second ApplyProperties. It calls
                ' Save on the same collection again. On success it redirects exactly as the normal
                ' path does; on failure it logs the error and falls through to show the page
                ' again.
                Try
                    eleViewModel.SelectedSite.ElevatorGroupAccessLevels.Save()
                    Return RedirectToAction("ElevatorGroupAccessLevels", New With {.siteID = eleViewModel.SelectedSiteID, .groupID = eleViewModel.SelectedGroupID, .bankID = eleViewModel.SelectedBankID})
                Catch exx As Exception
                    ErrorManagement.LogError(exx.ToString)
                    ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                End Try
                ' Reached only when the retried save threw, so ModelState already holds the
                ' ProblemSaving message.
                Return View("ElevatorGroupAccessLevels", eleViewModel)
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                Return View("ElevatorGroupAccessLevels", eleViewModel)
            End Try
        Else
            Return View("ElevatorGroupAccessLevels", eleViewModel)
        End If
    End Function

    <HttpGet()>
    Function ApplyElevatorGroupAccessLevelSettings() As ActionResult
        ' Redirects to the elevator index with no route values.
        Return RedirectToAction("ElevatorGroupAccessLevels")
    End Function

    ''' <summary>
    ''' Returns only the ElevatorGroupAccessLevelsGrid partial, with empty or missing IDs ignored.
    ''' </summary>
    <GeneralAccessDeniedAuthorize(Roles:="View-GroupAccessLevels")> _
    <HttpGet()>
    Function RefreshElevatorGroupAccessLevels(Optional siteID As Guid? = Nothing,
                              Optional groupID As Guid? = Nothing,
                              Optional bankID As Guid? = Nothing) As ActionResult
        If User.Identity.IsAuthenticated Then
            Dim eleViewModel As New ElevatorGroupAccessControlViewModel

            If siteID.HasValue AndAlso Not siteID.Value.Equals(Guid.Empty) Then
                eleViewModel.SelectedSiteID = siteID.Value
            End If

            If groupID.HasValue AndAlso Not groupID.Value.Equals(Guid.Empty) Then
                eleViewModel.SelectedGroupID = groupID.Value
            End If

            If bankID.HasValue AndAlso Not bankID.Value.Equals(Guid.Empty) Then
                eleViewModel.SelectedBankID = bankID.Value
            End If

            Return PartialView("ElevatorGroupAccessLevelsGrid", eleViewModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function
#End Region
End Class

End Namespace
