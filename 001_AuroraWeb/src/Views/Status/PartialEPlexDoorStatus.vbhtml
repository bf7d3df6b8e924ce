@ModelType EPlexDoorStatusViewModel
@Code
    Dim group As Valvivio.DoorGroup = Model.SelectedDoorGroup
End Code
@If group IsNot Nothing Then
    @<table class="grid">
        <tr><th>Lock</th><th>Status</th><th>Lockdown</th><th></th></tr>
        @For Each door As Valvivio.EPlexDoor In group.AssignedDoors
            Dim action As Object = New With {.siteID = Model.SelectedSiteID, .doorGroupID = group.ID, .doorID = door.ID, .refreshTimer = Model.RefreshTimer}
            @<tr>
                <td>@door.Name</td>
                <td>@(If(door.ArmedStatus = Valvivio.Enums.DeviceStatus.Armed, "Locked", If(door.ArmedStatus = Valvivio.Enums.DeviceStatus.Disarmed, "Unlocked", "Unknown")))</td>
                <td>@door.LockDownStatus</td>
                <td>
                    @If door.HasGateway Then
                        @Html.ActionLink("Lock", "LockEPlexDoor", action) @:|
                        @Html.ActionLink("Unlock", "UnlockEPlexDoor", action) @:|
                        @Html.ActionLink("Pulse", "PulseEPlexDoor", action) @:|
                        @Html.ActionLink("Sync", "SynchronizeEPlexDoor", New With {.siteID = Model.SelectedSiteID, .doorGroupID = group.ID, .doorID = door.ID, .fullSync = False, .refreshTimer = Model.RefreshTimer}) @:|
                        @Html.ActionLink("Full sync", "SynchronizeEPlexDoor", New With {.siteID = Model.SelectedSiteID, .doorGroupID = group.ID, .doorID = door.ID, .fullSync = True, .refreshTimer = Model.RefreshTimer}) @:|
                        @Html.ActionLink("Set clock", "SynchronizeEPlexDoorClock", action)
                    Else
                        @:No gateway
                    End If
                </td>
            </tr>
        Next
    </table>
    @<p>
        @Html.ActionLink("Lock all locks", "LockAllDoorGroupEPlexDoors", New With {.siteID = Model.SelectedSiteID, .doorGroupID = group.ID, .refreshTimer = Model.RefreshTimer}) |
        @Html.ActionLink("Unlock all locks", "UnlockAllDoorGroupEPlexDoors", New With {.siteID = Model.SelectedSiteID, .doorGroupID = group.ID, .refreshTimer = Model.RefreshTimer})
    </p>
End If
