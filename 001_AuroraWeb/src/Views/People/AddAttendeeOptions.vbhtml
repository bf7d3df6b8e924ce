@ModelType VisitViewModel
@Code
    Dim criteria As PersonSearchCriteriaViewModel = Model.PersonSearch.SearchCriteria
End Code
@* Finding people to add to the visit: a person search whose results can be ticked as attendees. *@
<fieldset id="attendee-options">
    <legend>Add attendees</legend>
    <label for="Name">Name</label> @Html.TextBox("Name", criteria.Name)
    <label for="PageSize">Page size</label> @Html.DropDownList("PageSize", New SelectList(Model.PersonSearch.PageSizeOptions, Model.PersonSearch.PageSize))
    <label for="Page">Page</label> @Html.DropDownList("Page", New SelectList(Model.PersonSearch.PageNumberOptions, Model.PersonSearch.Page))
    <input type="submit" value="Find" />
    @If Model.PersonSearch.People IsNot Nothing Then
        @<p>@Model.PersonSearch.PeoplePagingMetaData</p>
        For Each person As Valvivio.Person In Model.PersonSearch.People.Where(Function(p) Not Model.AttendeeIDs.Contains(p.ID))
            @<div class="field"><label><input type="checkbox" name="AttendeeIDs" value="@person.ID" /> @person.Name</label></div>
        Next
    End If
</fieldset>
