@ModelType TimeZoneSettingsBySiteViewModel
@Code
    ViewData("Title") = "New schedule"
End Code
<h2>New schedule</h2>
@Using Html.BeginForm("Create", "Schedules", New With {.id = Model.SiteID, .scheduleType = Model.ScheduleType}, FormMethod.Post)
    @Html.Partial("ScheduleFields", Model)
    @<input type="submit" value="Create" />
End Using
@Html.ActionLink("Schedules", "Index", "Schedules", New With {.id = Model.SiteID}, Nothing)
