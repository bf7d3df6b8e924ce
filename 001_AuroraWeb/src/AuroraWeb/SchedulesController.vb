Imports Valvivio
Imports System.Web.Mvc
Imports AuroraWeb.HtmlHelpers.AuroraWebExtensions

Namespace AuroraWeb
    ''' <summary>
    ''' The two class-level authorization attributes apply to every action, in addition to the
    ''' attributes on each action.
    ''' </summary>
    <ErrorHandlerLogging>
    <ValvivioAuthorize(Roles:="IsWebEnabled")>
    <ValvivioAuthorize(Roles:="View-TimeZones, Edit-TimeZones, Delete-TimeZones")>
    Public Class SchedulesController
        Inherits System.Web.Mvc.Controller

#Region " Actions "

#Region " Read "

        ''' <summary>
        ''' Each action also checks that the user is an authenticated ValvivioPrincipal, and sends
        ''' everyone else to Account/LogOn.
        ''' </summary>
        <ValvivioAuthorize(Roles:="View-TimeZones")>
        Function Index(ByVal id As Guid?, Optional errorMessage As String = "") As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                Dim model As New TimeZoneOptionsViewModel
                ' Guid.Empty is treated the same as no site, which leaves the model with nothing
                ' selected.
                If id.HasValue AndAlso Not Guid.Equals(id.Value, Guid.Empty) Then
                    model.SelectedSiteID = id.Value
                    ' The application-wide time zone list is refreshed first, and then the
                    ' selected site's own list is refreshed.
                    ApplicationSettings.TimeZones.Refresh(True)
                    If model.SelectedSite IsNot Nothing Then
                        model.SelectedSite.TimeZones.Refresh(False)
                    End If
                End If
                ' Other actions pass errorMessage through the redirect query string. The empty key
                ' makes it a model-level error rather than one tied to a field.
                If String.IsNullOrEmpty(errorMessage) = False Then
                    ModelState.AddModelError("", errorMessage)
                End If
                Return View(model)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

        ''' <summary>
        ''' Here the site comes from the posted form rather than the route, and it gets the same
        ''' two-step refresh.
        ''' </summary>
        <ValvivioAuthorize(Roles:="View-TimeZones")>
        <HttpPost>
        Function Index(ByVal collection As FormCollection) As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                Dim model As New TimeZoneOptionsViewModel
                TryUpdateModel(model, collection)

                If model.SelectedSite IsNot Nothing Then
                    ApplicationSettings.TimeZones.Refresh(True)
                    model.SelectedSite.TimeZones.Refresh(False)
                End If

                Return View(model)
            Else
                Return RedirectToAction("LogOn", "Account")
            End If
        End Function

        <ValvivioAuthorize(Roles:="View-TimeZones")>
        Function Details(ByVal id As Guid, ByVal siteID As Guid) As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                Dim model As New TimeZoneSettingsBySiteViewModel(id, siteID)
                ' A schedule that can't be found sends the user back to that site's Index, which
                ' shows the ScheduleNoLongerExists message.
                If model.TimeZone Is Nothing Then
                    Return RedirectToAction("Index", "Schedules", New With {.id = siteID, .errorMessage = RetrieveResource("ScheduleNoLongerExists")})
                Else
                    Return View(model)
                End If
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

#End Region

#Region " Edit/Update "

        <ValvivioAuthorize(Roles:="View-TimeZones")>
        <ValvivioAuthorize(Roles:="Edit-TimeZones")>
        <HttpPost>
        Function Details(ByVal id As Guid, ByVal siteID As Guid, ByVal collection As FormCollection) As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                'update
                Dim model As New TimeZoneSettingsBySiteViewModel
                ' The model is bound from the request's value providers, so the id, siteID and
                ' collection parameters are not read here.
                TryUpdateModel(model)

                ' Both the schedule and its site must resolve. If either is missing, the user goes
                ' back to Index, keyed by the bound SiteID.
                If model.TimeZone IsNot Nothing AndAlso model.Site IsNot Nothing Then
                    ' A save happens only when validation passes and the model's PerformSave is
                    ' true. Otherwise the posted values are shown again unchanged.
                    If ModelState.IsValid AndAlso model.PerformSave Then
                        Try
                            ' After the site's collection is saved, CleanUp and RefreshFromSource
                            ' run on the model before it is rendered again.
                            model.Site.TimeZones.Save()
                            model.CleanUp()
                            model.RefreshFromSource()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                        End Try
                    End If
                Else
                    Return RedirectToAction("Index", New With {.id = model.SiteID, .errorMessage = RetrieveResource("ScheduleNoLongerExists")})
                End If

                Return View(model)
            Else
                Return RedirectToAction("LogOn", "Account")
            End If
        End Function

#End Region

#Region " Create "

        ''' <summary>
        ''' The site is looked up only among the signed-in principal's own sites, so an id for any
        ''' other site is handled as not found.
        ''' </summary>
        <ValvivioAuthorize(Roles:="View-TimeZones")>
        Function Create(ByVal id As Guid, ByVal scheduleType As Enums.ScheduleTypes) As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                Dim site As Site = CType(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Guid.Equals(x.ID, id))

                ' Reader schedules can't be created through this action. The redirect keeps the
                ' site id when the site was found.
                If scheduleType = Enums.ScheduleTypes.Reader Then
                    If site IsNot Nothing Then
                        Return RedirectToAction("Index", "Schedules", New With {.id = site.ID, .errorMessage = RetrieveResource("NoPermission")})
                    Else
                        Return RedirectToAction("Index", "Schedules", New With {.errorMessage = RetrieveResource("NoPermission")})
                    End If
                ElseIf site IsNot Nothing Then
                    ' A new schedule is created in the site's collection only to build the form's
                    ' model. RejectChanges is then called on it, and nothing is saved on GET.
                    Dim schedule As TimeZoneSettingsBySite = site.TimeZones.Create(scheduleType)
                    Dim model As New TimeZoneSettingsBySiteViewModel(schedule.TimeZone, site)
                    schedule.RejectChanges()
                    Return View(model)
                Else
                    ' This message is a literal English string and does not come from
                    ' RetrieveResource.
                    Return RedirectToAction("Index", New With {.id = id, .errorMessage = "The site you were working with could not be found"})
                End If
            Else
                Return RedirectToAction("LogOn", "Account")
            End If
        End Function

        <ValvivioAuthorize(Roles:="View-TimeZones")>
        <ValvivioAuthorize(Roles:="Add-TimeZones")>
        <HttpPost>
        Function Create(ByVal id As Guid, ByVal collection As FormCollection, ByVal scheduleType As Enums.ScheduleTypes) As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                Dim site As Site = CType(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Guid.Equals(x.ID, id))

                'save
                If scheduleType = Enums.ScheduleTypes.Reader Then
                    If site IsNot Nothing Then
                        Return RedirectToAction("Index", "Schedules", New With {.id = site.ID, .errorMessage = RetrieveResource("NoPermission")})
                    Else
                        Return RedirectToAction("Index", "Schedules", New With {.errorMessage = RetrieveResource("NoPermission")})
                    End If
                ElseIf site IsNot Nothing Then
                    ' Each post creates a new schedule and binds the form onto its model.
                    Dim schedule As TimeZoneSettingsBySite = site.TimeZones.Create(scheduleType)
                    Dim model As New TimeZoneSettingsBySiteViewModel(schedule.TimeZone, site)
                    TryUpdateModel(model)
                    If ModelState.IsValid AndAlso model.PerformSave Then
                        Try
                            site.TimeZones.Save()
                            ' After a successful save, the user is redirected to Details using the
                            ' new schedule's id.
                            Return RedirectToAction("Details", New With {.siteID = model.SiteID, .id = model.TimeZone.ID})
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                        End Try
                    Else
                        ' An invalid post, or one where PerformSave is false, rejects the new
                        ' schedule's changes before the form is shown again.
                        schedule.RejectChanges()
                    End If
                    Return View(model)
                Else
                    Return RedirectToAction("Index", New With {.id = id, .errorMessage = "The site you were working with could not be found"})
                End If
            Else
                Return RedirectToAction("LogOn", "Account")
            End If
        End Function

#End Region

#Region " Delete "

        ''' <summary>
        ''' The anti-forgery token is validated, and the action must be posted.
        ''' </summary>
        <ValvivioAuthorize(Roles:="Delete-TimeZones")>
        <HttpPost>
        <ValidateAntiForgeryToken>
        Function Delete(ByVal siteID As Guid, ByVal scheduleID As Guid) As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                Dim schedule As TimeZoneSettingsBySite = Nothing
                Dim site As Site = CType(User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Guid.Equals(x.ID, siteID))
                If site IsNot Nothing Then
                    ' Schedules are matched by their TimeZone's ID, and only within a site that
                    ' belongs to the principal.
                    schedule = site.TimeZones.FirstOrDefault(Function(setting) Guid.Equals(setting.TimeZone.ID, scheduleID))
                End If

                If schedule IsNot Nothing Then
                    Try
                        site.TimeZones.Delete(schedule)
                        ' Route value keys are case-insensitive, so .ID reaches Index's id
                        ' parameter.
                        Return RedirectToAction("Index", New With {.ID = siteID})
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        Return RedirectToAction("Index", New With {.ID = siteID, .errorMessage = RetrieveResource("ProblemSaving")})
                    End Try
                End If

                ' When either the site or the schedule can't be found, the redirect goes to Index
                ' with no site selected.
                Return RedirectToAction("Index")
            Else
                Return RedirectToAction("LogOn", "Account")
            End If
        End Function

#End Region

#End Region

#Region " Partial Actions "

        ''' <summary>
        ''' Unlike Details, this does not redirect when the schedule can't be found; the model is
        ''' passed to the view as built.
        ''' </summary>
        <ValvivioAuthorize(Roles:="View-TimeZones")>
        Function ViewSchedule(ByVal id As Guid, ByVal siteID As Guid) As ActionResult
            If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
                Dim model As New TimeZoneSettingsBySiteViewModel(id, siteID)
                Return View(model)
            End If
            Return RedirectToAction("LogOn", "Account")
        End Function

#End Region

    End Class
End Namespace
