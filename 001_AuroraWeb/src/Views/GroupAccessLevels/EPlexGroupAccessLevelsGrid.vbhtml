@ModelType EPlexGroupAccessControlViewModel
@Code
    Dim levels As IEnumerable(Of Valvivio.EPlexGroupAccessLevel) = Model.GroupAccessLevels
End Code
@If levels IsNot Nothing Then
    Using Html.BeginForm("ApplyEPlexGroupAccessLevelSettings", "GroupAccessLevels", FormMethod.Post)
        @Html.Hidden("SelectedSiteID", Model.SelectedSiteID)
        @Html.Hidden("SelectedGroupID", Model.SelectedGroupID)
        @Html.Hidden("SelectedDoorGroupID", Model.SelectedDoorGroupID)
        @<table class="list">
            <tr><th></th><th>E-Plex door</th><th>Schedule</th></tr>
            @For Each level As Valvivio.EPlexGroupAccessLevel In levels
                @<tr>
                    <td><input type="checkbox" name="SelectedEPlexDoorIDs" value="@level.EPlexDoor.ID" @(If(Model.SelectedEPlexDoorIDs.Contains(level.EPlexDoor.ID), "checked", "")) /></td>
                    <td>@level.EPlexDoor.Name</td>
                    <td>@(If(level.TimeZone.Name = "", "Not applicable", level.TimeZone.Name))</td>
                </tr>
            Next
        </table>
        If User.IsInRole("Edit-GroupAccessLevels") Then
            @Html.Partial("TimeZoneSelect", Model.TimeZoneOptions)
            @<input type="submit" value="Apply" />
        End If
    End Using
End If
