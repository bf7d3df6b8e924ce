@ModelType IEnumerable(Of Valvivio.TimeZone)
<label for="SelectedTimeZoneID">Schedule</label>
<select id="SelectedTimeZoneID" name="SelectedTimeZoneID">
    @For Each timeZone As Valvivio.TimeZone In Model
        @<option value="@timeZone.ID">@(If(timeZone.Name = "", "Not applicable", timeZone.Name))</option>
    Next
</select>
