@ModelType TimeZoneSettingsBySiteViewModel
@Code
    ViewData("Title") = Model.Name
End Code
<h2>@Model.Name</h2>
@Using Html.BeginForm("Details", "Schedules", New With {.id = Model.TimeZoneID, .siteID = Model.SiteID}, FormMethod.Post)
    @Html.Partial("ScheduleFields", Model)
    If User.IsInRole("Edit-TimeZones") Then
        @<input type="submit" value="Save" />
    End If
End Using
@Html.ActionLink("Schedules", "Index", "Schedules", New With {.id = Model.SiteID}, Nothing)
