@ModelType TransactionReportViewModel
@Code
    Dim search As PeopleSearchViewModel = Model.PersonSearch
End Code
<div id="people-filters">
    <div class="field">
        <label for="Name">Name</label>
        @Html.TextBox("Name", search.SearchCriteria.Name)
        <button type="submit" formaction="@Url.Action("TransactionReport", "Reports")">Search</button>
    </div>
    @If User.IsInRole("View-People") AndAlso Model.People IsNot Nothing Then
        For Each person As Valvivio.Person In Model.People
            @<label class="option"><input type="checkbox" name="PeopleIDs" value="@person.ID" @(If(Model.PeopleIDs.Contains(person.ID), "checked", "")) /> @person.Surname, @person.GivenName</label>
        Next
    End If
    <div class="field">
        @search.PeoplePagingMetaData
        <select name="PersonSearch.Page">
            @For Each page As Integer In search.PageNumberOptions
                @<option value="@page" @(If(page = search.Page, "selected", ""))>@page</option>
            Next
        </select>
        <select name="PersonSearch.PageSize">
            @For Each size As Integer In search.PageSizeOptions
                @<option value="@size" @(If(size = search.PageSize, "selected", ""))>@size</option>
            Next
        </select>
    </div>
</div>
