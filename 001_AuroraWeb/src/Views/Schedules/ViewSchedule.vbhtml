@ModelType TimeZoneSettingsBySiteViewModel
@Code
    ViewData("Title") = Model.Name
    Dim dayNames As String() = Globalization.CultureInfo.InvariantCulture.DateTimeFormat.DayNames
End Code
<h2>@Model.Name</h2>
<table class="list">
    <tr><th>Day</th><th>Start</th><th>End</th></tr>
    @For Each period As Valvivio.TimePeriod In Model.TimeZoneTimePeriods.OrderBy(Function(p) p.StartTime)
        @<tr><td>@dayNames(period.Day)</td><td>@period.StartTime.ToString("hh\:mm")</td><td>@period.EndTime.ToString("hh\:mm")</td></tr>
    Next
    @For holiday As Integer = 0 To Model.HolidayTimePeriods.Count - 1
        For Each period As Valvivio.TimePeriod In Model.HolidayTimePeriods(holiday)
            @<tr><td>Holiday @(holiday + 1)</td><td>@period.StartTime.ToString("hh\:mm")</td><td>@period.EndTime.ToString("hh\:mm")</td></tr>
        Next
    Next
</table>
@If Model.DefaultOffTimes IsNot Nothing AndAlso Model.DefaultOffTimes.Count > 0 Then
    @<p>Default off times:
        @For Each offTime As Valvivio.TimePeriod In Model.DefaultOffTimes.OrderBy(Function(p) p.EndTime)
            @<span>@dayNames(offTime.EndTime.Days) @offTime.EndTime.ToString("hh\:mm");</span>
        Next
    </p>
End If
@Html.ActionLink("Schedules", "Index", "Schedules", New With {.id = Model.SiteID}, Nothing)
