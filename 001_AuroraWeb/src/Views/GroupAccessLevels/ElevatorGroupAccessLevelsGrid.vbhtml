@ModelType ElevatorGroupAccessControlViewModel
@Code
    Dim levels As IEnumerable(Of Valvivio.ElevatorGroupAccessLevel) = Model.GroupAccessLevels
    Dim timeZones As New List(Of Valvivio.TimeZone)({Valvivio.TimeZone.NotApplicable, Valvivio.TimeZone.AllDay})
    timeZones.AddRange(Model.TimeZoneOptions.Where(Function(t) Not timeZones.Contains(t)))
End Code
@If levels IsNot Nothing Then
    Using Html.BeginForm("ApplyElevatorGroupAccessLevelSettings", "GroupAccessLevels", FormMethod.Post)
        @Html.Hidden("SelectedSiteID", Model.SelectedSiteID)
        @Html.Hidden("SelectedGroupID", Model.SelectedGroupID)
        @Html.Hidden("SelectedBankID", Model.SelectedBankID)
        @<table class="list">
            <tr><th></th><th>Floor</th><th>Bank</th><th>Schedule</th></tr>
            @For Each level As Valvivio.ElevatorGroupAccessLevel In levels
                @<tr>
                    <td><input type="checkbox" name="SelectedFloorIDs" value="@level.Floor.ID" @(If(Model.SelectedFloorIDs.Contains(level.Floor.ID), "checked", "")) /></td>
                    <td>@level.Floor.Name</td>
                    <td>@CType(level.Floor.Parent, Valvivio.Bank).Name</td>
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
