@ModelType DoorGroupAccessControlViewModel
@Code
    Dim levels As IEnumerable(Of Valvivio.DoorGroupAccessLevel) = Model.GroupAccessLevels
    Dim timeZones As New List(Of Valvivio.TimeZone)({Valvivio.TimeZone.NotApplicable, Valvivio.TimeZone.AllDay})
    timeZones.AddRange(Model.TimeZoneOptions.Where(Function(t) Not timeZones.Contains(t)))
End Code
@If levels IsNot Nothing Then
    Using Html.BeginForm("ApplyDoorGroupAccessLevelSettings", "GroupAccessLevels", FormMethod.Post)
        @Html.Hidden("SelectedSiteID", Model.SelectedSiteID)
        @Html.Hidden("SelectedGroupID", Model.SelectedGroupID)
        @Html.Hidden("SelectedPanelID", Model.SelectedPanelID)
        @<table class="list">
            <tr><th></th><th>Reader</th><th>Panel</th><th>Schedule</th></tr>
            @For Each level As Valvivio.DoorGroupAccessLevel In levels
                @<tr>
                    <td><input type="checkbox" name="SelectedReaderIDs" value="@level.Reader.ID" @(If(Model.SelectedReaderIDs.Contains(level.Reader.ID), "checked", "")) /></td>
                    <td>@level.Reader.Name</td>
                    <td>@CType(level.Reader.Parent, Valvivio.Panel).Name</td>
                    <td>@(If(level.TimeZone.Name = "", "Not applicable", level.TimeZone.Name))</td>
                </tr>
            Next
        </table>
        If User.IsInRole("Edit-GroupAccessLevels") Then
            @Html.Partial("TimeZoneSelect", timeZones)
            @<input type="submit" value="Apply" />
        End If
    End Using
End If
