@ModelType PeopleSearchViewModel
@Code
    ViewData("Title") = "People"
    Dim criteria As PersonSearchCriteriaViewModel = Model.SearchCriteria
End Code
<h2>People</h2>
@If Not String.IsNullOrEmpty(Request.QueryString("errorMessage")) Then
    @<p class="error">@Request.QueryString("errorMessage")</p>
End If
@Html.ValidationSummary(True)
@Using Html.BeginForm("Search", "People", FormMethod.Post)
    @<fieldset>
        <div class="field"><label for="Name">Name</label> @Html.TextBox("Name", criteria.Name)</div>
        <div class="field"><label for="CardNumber">Card number</label> @Html.TextBox("CardNumber", criteria.CardNumber)</div>
        <div class="field"><label for="GroupName">Group</label> @Html.TextBox("GroupName", criteria.GroupName)</div>
        <div class="field"><label for="OptionalField">Optional field</label> @Html.TextBox("OptionalField", criteria.OptionalField)</div>
        <div class="field"><label for="SiteName">Site</label> @Html.TextBox("SiteName", criteria.SiteName)</div>
        @If Not String.IsNullOrEmpty(criteria.CustomPersonIdeitiferLabel) Then
            @<div class="field"><label for="CustomPersonIdentifier">@criteria.CustomPersonIdeitiferLabel</label> @Html.TextBox("CustomPersonIdentifier", criteria.CustomPersonIdentifier)</div>
        End If
        <div class="field">
            <label for="PersonTypeID">Type</label>
            <select id="PersonTypeID" name="PersonTypeID">
                <option value="@Guid.Empty">Any</option>
                @For Each personType As Valvivio.PersonType In Valvivio.ApplicationSettings.PersonTypes
                    @<option value="@personType.ID" @(If(personType.ID = criteria.PersonTypeID, "selected", ""))>@personType.Name</option>
                Next
            </select>
        </div>
        <div class="field">
            <label for="VisitType">Visit</label>
            <select id="VisitType" name="VisitType">
                <option value="">Any</option>
                @For Each visitStatus As Valvivio.Enums.VisitStatus In [Enum].GetValues(GetType(Valvivio.Enums.VisitStatus))
                    @<option value="@visitStatus" @(If(criteria.VisitType.HasValue AndAlso criteria.VisitType.Value = visitStatus, "selected", ""))>@visitStatus</option>
                Next
            </select>
            @Html.CheckBox("TodaysVisitsOnly", criteria.TodaysVisitsOnly) <label for="TodaysVisitsOnly">Today's visits only</label>
        </div>
        <div class="field">
            <label for="ExpiryStartDate">Expiring from (MM/dd/yyyy)</label> @Html.TextBox("ExpiryStartDate", If(criteria.ExpiryStartDate.HasValue, criteria.ExpiryStartDate.Value.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), ""))
            <label for="ExpiryEndDate">to</label> @Html.TextBox("ExpiryEndDate", If(criteria.ExpiryEndDate.HasValue, criteria.ExpiryEndDate.Value.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), ""))
        </div>
        <div class="field"><label for="ActiveType">Active</label> @Html.DropDownList("ActiveType", New SelectList(criteria.ActiveTypeOptions, criteria.ActiveType))</div>
        <div class="field">
            <label for="SortOn">Sort on</label> @Html.DropDownList("SortOn", New SelectList(criteria.SortOnOptions, criteria.SortOn))
            @Html.DropDownList("SortDirection", New SelectList(criteria.SortDirectionOptions, criteria.SortDirection))
        </div>
        <div class="field">
            @Html.CheckBox("IncludeDeletedPeople", criteria.IncludeDeletedPeople) <label for="IncludeDeletedPeople">Include deleted people</label>
            @Html.CheckBox("ShowImages", criteria.ShowImages) <label for="ShowImages">Show photos</label>
        </div>
        <div class="field">
            <label for="PageSize">Page size</label> @Html.DropDownList("PageSize", New SelectList(Model.PageSizeOptions, Model.PageSize))
            <label for="Page">Page</label> @Html.DropDownList("Page", New SelectList(Model.PageNumberOptions, Model.Page))
        </div>
    </fieldset>
    @<input type="submit" value="Search" />
End Using
@If User.IsInRole("Add-People") Then
    @<p>@Html.ActionLink("Add a person", "CreatePerson", "People")</p>
End If
<div id="search-results">
    @Html.Partial("SearchResults", Model)
</div>
