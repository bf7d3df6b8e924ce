@ModelType TimeZoneOptionsViewModel
@Code
    ViewData("Title") = "Schedules"
End Code
<h2>Schedules</h2>
@Html.ValidationSummary(True)
@Using Html.BeginForm("Index", "Schedules", FormMethod.Post)
    @<select id="SelectedSiteID" name="SelectedSiteID">
        <option value=""></option>
        @For Each site As Valvivio.Site In Model.SiteOptions
            @<option value="@site.ID" @(If(site.ID = Model.SelectedSiteID, "selected", ""))>@site.Name</option>
        Next
    </select>
    @<input type="submit" value="Select" />
End Using
@If Model.SelectedSite IsNot Nothing Then
    @<table class="list">
        <tr><th>Number</th><th>Name</th><th>Type</th><th></th></tr>
        @For Each schedule As Valvivio.TimeZoneSettingsBySite In Model.SelectedSite.TimeZones.OrderBy(Function(s) s.TimeZoneNumber)
            @<tr>
                <td>@schedule.TimeZoneNumber</td>
                <td>@Html.ActionLink(schedule.TimeZone.Name, "Details", "Schedules", New With {.id = schedule.TimeZone.ID, .siteID = Model.SelectedSiteID}, Nothing)</td>
                <td>@schedule.TimeZone.Type</td>
                <td>
                    @Html.ActionLink("View", "ViewSchedule", "Schedules", New With {.id = schedule.TimeZone.ID, .siteID = Model.SelectedSiteID}, Nothing)
                    @If User.IsInRole("Delete-TimeZones") Then
                        Using Html.BeginForm("Delete", "Schedules", New With {.siteID = Model.SelectedSiteID, .scheduleID = schedule.TimeZone.ID}, FormMethod.Post)
                            @Html.AntiForgeryToken()
                            @<input type="submit" value="Delete" />
                        End Using
                    End If
                </td>
            </tr>
        Next
    </table>
    If User.IsInRole("Add-TimeZones") Then
        For Each scheduleType As Valvivio.Enums.ScheduleTypes In {Valvivio.Enums.ScheduleTypes.DoorSchedule, Valvivio.Enums.ScheduleTypes.Weekly, Valvivio.Enums.ScheduleTypes.EPlex}
            @Html.ActionLink("New " & scheduleType.ToString(), "Create", "Schedules", New With {.id = Model.SelectedSiteID, .scheduleType = scheduleType}, Nothing) @<span> </span>
        Next
    End If
End If
