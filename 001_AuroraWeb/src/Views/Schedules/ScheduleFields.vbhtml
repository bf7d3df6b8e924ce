@ModelType TimeZoneSettingsBySiteViewModel
@Code
    ' Each period row posts "key~d:h:m:s" for its start and its end; the key is the period's
    ' start as "d_h_m_s" (a new row uses second 59, which no stored period has), and an empty
    ' time after "~" deletes the period. Times are offered in quarter hours.
    Dim dayNames As String() = Globalization.CultureInfo.InvariantCulture.DateTimeFormat.DayNames
    Dim rows As New List(Of Tuple(Of String, Integer, TimeSpan, TimeSpan, String))
    For Each period As Valvivio.TimePeriod In Model.TimeZoneTimePeriods.OrderBy(Function(p) p.StartTime)
        rows.Add(Tuple.Create("TimeZoneTimePeriod", period.Day, period.StartTime, period.EndTime, dayNames(period.Day)))
    Next
    For day As Integer = 0 To 6
        rows.Add(Tuple.Create("TimeZoneTimePeriod", day, New TimeSpan(day, 23, 59, 59), TimeSpan.MinValue, dayNames(day) & " (new)"))
    Next
    If Model.ScheduleType <> Valvivio.Enums.ScheduleTypes.EPlex Then
        For holiday As Integer = 0 To Model.HolidayTimePeriods.Count - 1
            For Each period As Valvivio.TimePeriod In Model.HolidayTimePeriods(holiday)
                rows.Add(Tuple.Create("TimeZoneHoliday" & holiday, 0, period.StartTime, period.EndTime, "Holiday " & (holiday + 1)))
            Next
            rows.Add(Tuple.Create("TimeZoneHoliday" & holiday, 0, New TimeSpan(0, 23, 59, 59), TimeSpan.MinValue, "Holiday " & (holiday + 1) & " (new)"))
        Next
    End If
    Dim offDays As New List(Of Tuple(Of Integer, String)) From {Tuple.Create(-1, "")}
    For day As Integer = 0 To 6
        offDays.Add(Tuple.Create(day, dayNames(day)))
    Next
    offDays.AddRange({Tuple.Create(7, "Holiday 1"), Tuple.Create(8, "Holiday 2"), Tuple.Create(9, "Holiday 3"), Tuple.Create(10, "Monday to Friday"), Tuple.Create(11, "Every day"), Tuple.Create(12, "Every day and holidays")})
End Code
@Html.ValidationSummary(False)
@Html.Hidden("SiteID", Model.SiteID)
@Html.Hidden("PerformSave", "true")
@Html.Hidden("SelectedTab", Model.SelectedTab)
@Html.Hidden("ChangesMade", Model.ChangedIDStrings)
<div class="field">
    <label for="Name">Name</label>
    @Html.TextBox("Name", Model.Name)
    <span>@Model.ScheduleType</span>
</div>
<table class="list" id="schedule-details-tab">
    <tr><th>Day</th><th>Start</th><th>End</th></tr>
    @For Each row As Tuple(Of String, Integer, TimeSpan, TimeSpan, String) In rows
        Dim key As String = String.Format("{0}_{1}_{2}_{3}", row.Item3.Days, row.Item3.Hours, row.Item3.Minutes, row.Item3.Seconds)
        Dim isNew As Boolean = row.Item3.Seconds = 59
        @<tr>
            <td>@row.Item5</td>
            @For Each part As Tuple(Of String, TimeSpan) In {Tuple.Create("Starts", row.Item3), Tuple.Create("Ends", row.Item4)}
                @<td>
                    <select name="@(row.Item1 & part.Item1)">
                        <option value="@(key & "~")">@(If(isNew, "", "(delete)"))</option>
                        @For Each time As TimeSpan In Enumerable.Range(0, 96).Select(Function(quarter) New TimeSpan(row.Item2, quarter \ 4, (quarter Mod 4) * 15, 0)).Concat({New TimeSpan(row.Item2, 23, 59, 0), part.Item2}).Where(Function(t) t.Days = row.Item2 AndAlso t.Seconds = 0).Distinct().OrderBy(Function(t) t)
                            @<option value="@String.Format("{0}~{1}:{2}:{3}:0", key, time.Days, time.Hours, time.Minutes)" @(If(Not isNew AndAlso time = part.Item2, "selected", ""))>@time.ToString("hh\:mm")</option>
                        Next
                    </select>
                </td>
            Next
        </tr>
    Next
</table>
@If Model.ScheduleType <> Valvivio.Enums.ScheduleTypes.EPlex Then
    @<fieldset id="default-off-times-tab">
        <legend>Default off times</legend>
        @For Each offTime As Valvivio.TimePeriod In Model.DefaultOffTimes.OrderBy(Function(p) p.EndTime)
            @<label class="option"><input type="checkbox" name="DeletedDefaultOffTimes" value="@String.Format("{0}:{1}:{2}:0", offTime.EndTime.Days, offTime.EndTime.Hours, offTime.EndTime.Minutes)" /> delete @dayNames(offTime.EndTime.Days) @offTime.EndTime.ToString("hh\:mm")</label>
        Next
        @For Each offTime As Valvivio.TimePeriod In Model.DefaultHolidayOffTimes.OrderBy(Function(p) p.EndTime)
            @<label class="option"><input type="checkbox" name="DeletedHolidayOffTimes" value="@String.Format("{0}:{1}:{2}:0", offTime.EndTime.Days, offTime.EndTime.Hours, offTime.EndTime.Minutes)" /> delete Holiday @(offTime.EndTime.Days + 1) @offTime.EndTime.ToString("hh\:mm")</label>
        Next
        <div class="field">
            <label for="defaultOffDays">Add an off time on</label>
            <select id="defaultOffDays" name="defaultOffDays">
                @For Each offDay As Tuple(Of Integer, String) In offDays
                    @<option value="@offDay.Item1">@offDay.Item2</option>
                Next
            </select>
            <select name="defaultOffTimeHour">
                @For hour As Integer = 0 To 23
                    @<option value="@hour">@hour.ToString("00")</option>
                Next
            </select>
            <select name="defaultOffTimeMinute">
                @For minute As Integer = 0 To 59
                    @<option value="@minute">@minute.ToString("00")</option>
                Next
            </select>
        </div>
    </fieldset>
End If
