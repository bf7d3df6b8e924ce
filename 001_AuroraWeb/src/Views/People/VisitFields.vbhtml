@ModelType VisitViewModel
@* The fields of a visit's form (AddVisit, VisitDetails): times, status, comment and attendees. *@
@Html.Hidden("PersonID", Model.PersonID)
@Html.Hidden("VisitID", Model.VisitID)
<fieldset>
    <legend>Visit hosted by @Model.Person.Name</legend>
    @For Each bound As String In {"Arrival", "Departure"}
        Dim value As Date? = If(bound = "Arrival", Model.ArrivalDate, Model.DepartureDate)
        @<div class="field"><label>@bound (MM/dd/yyyy, hour, minute)</label>
            @Html.TextBox(bound & "Date", If(value.HasValue, value.Value.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), ""))
            @* Plain selects: DropDownList would select by the model's TimeSpan of the same name. *@
            @For Each part As Integer() In {New Integer() {24, If(value.HasValue, value.Value.Hour, 0)}, New Integer() {60, If(value.HasValue, value.Value.Minute, 0)}}
                @<select name="@(bound)Time">
                    @For Each number As Integer In Enumerable.Range(0, part(0))
                        @<option @(If(number = part(1), "selected", ""))>@number</option>
                    Next
                </select>
            Next
            @Html.ValidationMessage(bound & "Date")</div>
    Next
    <div class="field">
        <label for="StatusValue">Status</label>
        <select id="StatusValue" name="StatusValue">
            @For Each visitStatus As Valvivio.Enums.VisitStatus In [Enum].GetValues(GetType(Valvivio.Enums.VisitStatus))
                @<option value="@CInt(visitStatus)" @(If(visitStatus = Model.Status, "selected", ""))>@visitStatus</option>
            Next
        </select>
    </div>
    <div class="field"><label for="Comment">Comment</label> @Html.TextArea("Comment", Model.Comment)</div>
    <div class="field">Attendees:
        @For Each attendee As Valvivio.Person In Model.Attendees
            @<label><input type="checkbox" name="AttendeeIDs" value="@attendee.ID" checked /> @attendee.Name</label>
        Next
    </div>
</fieldset>
@Html.Partial("AddAttendeeOptions", Model)
<button type="submit" name="PerformSave" value="true">Save</button>
