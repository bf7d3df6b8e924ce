Imports System.IO
Imports System.Web.Mvc
Imports AuroraWeb.HtmlHelpers.AuroraWebExtensions

Namespace AuroraWeb
    ''' <summary>
    ''' Both class-level authorization attributes run before any action, so every action needs
    ''' IsWebEnabled and CanRunReports; the CanRunReports attribute on each action repeats that
    ''' requirement.
    ''' </summary>
    <ErrorHandlerLogging>
    <ValvivioAuthorize(Roles:="IsWebEnabled")>
    <ValvivioAuthorize(Roles:="CanRunReports")>
    Public Class ReportsController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' With no siteID this returns an empty model. With a siteID it preselects that site and
        ''' runs a person search limited to it, so the filters arrive already filled in.
        ''' </summary>
        <ValvivioAuthorize(Roles:="CanRunReports")>
        Function TransactionReport(Optional ByVal siteID As Guid? = Nothing) As ActionResult
            Dim model As New TransactionReportViewModel
            If siteID IsNot Nothing AndAlso siteID.HasValue Then
                model.SelectedSiteID = siteID.Value
                Dim searchCriteria As New PersonSearchCriteriaViewModel With {.WorkingSite = model.SelectedSite}
                model.PersonSearch = New PeopleSearchViewModel(searchCriteria)
                model.PersonSearch.GetPeople()
            End If
            Return View(model)
        End Function

        <ValvivioAuthorize(Roles:="CanRunReports")>
        <HttpPost>
        Function TransactionReport(ByVal collection As FormCollection) As ActionResult
            Dim searchCriteria As New PersonSearchCriteriaViewModel
            Dim people As PeopleSearchViewModel
            If TryUpdateModel(searchCriteria, collection) Then
                people = New PeopleSearchViewModel(searchCriteria)
            Else
                people = New PeopleSearchViewModel()
            End If
            Dim model As New TransactionReportViewModel
            TryUpdateModel(model, collection)
            ' With no collection passed, this binds people from the controller's own value
            ' providers, which include the request form and route values.
            TryUpdateModel(people)
            ' The working site always comes from the report model's selected site, replacing any
            ' working site bound above.
            people.SearchCriteria.WorkingSite = model.SelectedSite
            people.GetPeople()
            ' TryParse writes back through the ByRef property, and it writes 0 when the value
            ' won't parse. For example, "PersonSearch.PageSize"="25" gives 25, while "abc" or a
            ' missing key gives 0.
            Int32.TryParse(collection("PersonSearch.PageSize"), people.PageSize)
            Int32.TryParse(collection("PersonSearch.Page"), people.Page)
            model.PersonSearch = people
            ' Ajax posts get only the people-filter partial, so the client can refresh that region
            ' without reloading the page.
            If Request.IsAjaxRequest Then
                Return PartialView("TransReportPeopleFilters", model)
            Else
                Return View(model)
            End If
        End Function

        <ValvivioAuthorize(Roles:="CanRunReports")>
        <HttpPost>
        Function ResetTransactionReport(ByVal collection As FormCollection) As ActionResult
            Dim model As New TransactionReportViewModel
            TryUpdateModel(model, collection)
            Return RedirectToAction("TransactionReport", New With {.siteID = model.SelectedSiteID})
        End Function

        <ValvivioAuthorize(Roles:="CanRunReports")>
        Function RunReport() As ActionResult
            Return RedirectToAction("TransactionReport")
        End Function

        <ValvivioAuthorize(Roles:="CanRunReports")>
        <HttpPost>
        Function RunReport(ByVal collection As FormCollection) As ActionResult
            Dim searchCriteria As New PersonSearchCriteriaViewModel
            Dim people As PeopleSearchViewModel
            If TryUpdateModel(searchCriteria, collection) Then
                people = New PeopleSearchViewModel(searchCriteria)
            Else
                people = New PeopleSearchViewModel()
            End If
            TryUpdateModel(people)
            Dim model As New TransactionReportViewModel
            TryUpdateModel(model, collection)
            people.SearchCriteria.WorkingSite = model.SelectedSite
            model.PersonSearch = people
            model.PersonSearch.GetPeople()
            ' If no site is chosen or validation fails, the form is shown again with its bound
            ' values. Otherwise the report is run and the details view shows the results.
            If model.SelectedSite Is Nothing Or ModelState.IsValid = False Then
                Return View("TransactionReport", model)
            Else
                model.RunTransactionReport()

                Return View("TransactionReportDetails", model)
            End If
        End Function

        <ValvivioAuthorize(Roles:="CanRunReports")>
        <HttpPost>
        Function RunPDFReport(ByVal collection As FormCollection) As ActionResult
            Dim searchCriteria As New PersonSearchCriteriaViewModel
            Dim people As PeopleSearchViewModel
            If TryUpdateModel(searchCriteria, collection) Then
                people = New PeopleSearchViewModel(searchCriteria)
            Else
                people = New PeopleSearchViewModel()
            End If
            TryUpdateModel(people)
            Dim model As New TransactionReportViewModel
            TryUpdateModel(model, collection)
            people.SearchCriteria.WorkingSite = model.SelectedSite
            model.PersonSearch = people
            model.PersonSearch.GetPeople()
            If model.SelectedSite IsNot Nothing AndAlso ModelState.IsValid Then
                ' A Nothing stream falls through to the form view at the end, just like an invalid
                ' request.
                Dim stream As MemoryStream = model.TransactionsReport.RunPDFReport(False)
                If stream IsNot Nothing Then
                    ' Spaces are replaced after formatting, including those inside resource text.
                    ' For example, resources "Transaction Report", "From" and "To" with dates d1
                    ' and d2 give "Transaction_Report_from_d1_to_d2.pdf".
                    Dim fileName As String = String.Format("{0} {1} {2} {3} {4}.pdf", RetrieveResource("TransactionReport"), RetrieveResource("From").ToLower, model.FromDateString, RetrieveResource("To1").ToLower, model.ToDateString).Replace(" "c, "_"c)
                    ' ToArray copies the whole buffer no matter where the stream position is.
                    Return File(stream.ToArray(), "application/pdf", fileName)
                End If
            End If
            Return View("TransactionReport", model)
        End Function

        <ValvivioAuthorize(Roles:="CanRunReports")>
        <HttpPost>
        Function RunCSVReport(ByVal collection As FormCollection) As ActionResult
            Dim searchCriteria As New PersonSearchCriteriaViewModel
            Dim people As PeopleSearchViewModel
            If TryUpdateModel(searchCriteria, collection) Then
                people = New PeopleSearchViewModel(searchCriteria)
            Else
                people = New PeopleSearchViewModel()
            End If
            TryUpdateModel(people)
            Dim model As New TransactionReportViewModel
            TryUpdateModel(model, collection)
            people.SearchCriteria.WorkingSite = model.SelectedSite
            model.PersonSearch = people
            model.PersonSearch.GetPeople()
            If model.SelectedSite IsNot Nothing AndAlso ModelState.IsValid Then
                Dim stream As MemoryStream = model.TransactionsReport.RunCsvReport(False)
                If stream IsNot Nothing Then
                    Dim fileName As String = String.Format("{0} {1} {2} {3} {4}.csv", RetrieveResource("TransactionReport"), RetrieveResource("From").ToLower, model.FromDateString, RetrieveResource("To1").ToLower, model.ToDateString).Replace(" "c, "_"c)
                    Return File(stream.ToArray(), "application/csv", fileName)
                End If
            End If
            Return View("TransactionReport", model)
        End Function

    End Class
End Namespace
