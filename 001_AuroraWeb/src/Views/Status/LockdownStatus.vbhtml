@ModelType LockDownViewModel
@Html.Hidden("SelectedTab", Model.SelectedTab)
@If Model.SelectedSite IsNot Nothing Then
    @<fieldset id="acu-tab">
        <legend>Panels</legend>
        <table class="grid">
            <tr><th></th><th>Panel</th><th>Serial number</th><th>Lockdown</th></tr>
            @For Each panel As Valvivio.Panel In Model.SelectedSite.Panels
                @<tr>
                    <td><input type="checkbox" name="SelectedPanelIDs" value="@panel.ID" @(If(Model.SelectedPanelIDs.Contains(panel.ID), "checked", "")) /></td>
                    <td>@panel.Name</td>
                    <td>@panel.SerialNumber</td>
                    <td>@panel.LockDownStatus</td>
                </tr>
            Next
        </table>
    </fieldset>
    @<fieldset id="eplex-tab">
        <legend>E-Plex locks</legend>
        <table class="grid">
            <tr><th></th><th>Door group</th><th>Lock</th><th>Lockdown</th></tr>
            @For Each group As Valvivio.DoorGroup In Model.SelectedSite.DoorGroups
                For Each door As Valvivio.EPlexDoor In group.AssignedDoors
                    @<tr>
                        <td><input type="checkbox" name="SelectedEPlexDoorIDs" value="@door.ID" @(If(Model.SelectedEPlexDoorIDs.Contains(door.ID), "checked", "")) /></td>
                        <td>@group.Name</td>
                        <td>@door.Name</td>
                        <td>@door.LockDownStatus</td>
                    </tr>
                Next
            Next
        </table>
    </fieldset>
    @<p>@Html.ActionLink("Refresh", "LockDown", New With {.siteID = Model.SelectedSiteID})</p>
End If
