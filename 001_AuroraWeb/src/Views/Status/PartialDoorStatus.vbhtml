@ModelType DoorStatusViewModel
@Code
    Dim doors As Valvivio.DoorList = Model.SelectedPanelDoors
End Code
@If doors IsNot Nothing Then
    @<table class="grid">
        <tr><th>Door</th><th>Status</th><th></th></tr>
        @For Each door As Valvivio.Door In doors
            Dim action As Object = New With {.siteID = Model.SelectedSiteID, .panelID = Model.SelectedPanelID, .doorID = door.ID, .refreshTimer = Model.RefreshTimer}
            @<tr>
                <td>@door.Name</td>
                <td>@(If(door.ArmedStatus = Valvivio.Enums.DeviceStatus.Armed, "Locked", If(door.ArmedStatus = Valvivio.Enums.DeviceStatus.Disarmed, "Unlocked", "Unknown")))</td>
                <td>
                    @Html.ActionLink("Lock", "LockDoor", action) |
                    @Html.ActionLink("Unlock", "UnlockDoor", action) |
                    @Html.ActionLink("Pulse", "PulseDoor", action) |
                    @Html.ActionLink("Back to schedule", "DoorRevertToTimeZoneAssigned", action)
                    @Using Html.BeginForm("DoorTimedUnlock", "Status", FormMethod.Get)
                        @Html.Hidden("siteID", Model.SelectedSiteID)
                        @Html.Hidden("panelID", Model.SelectedPanelID)
                        @Html.Hidden("doorID", door.ID)
                        @Html.Hidden("refreshTimer", Model.RefreshTimer)
                        @<input type="text" name="timedUnlockValue" size="4" />
                        @<input type="submit" value="Unlock for minutes" />
                    End Using
                </td>
            </tr>
        Next
    </table>
    @<p>
        @Html.ActionLink("Lock all doors", "LockAllPanelDoors", New With {.siteID = Model.SelectedSiteID, .panelID = Model.SelectedPanelID, .refreshTimer = Model.RefreshTimer}) |
        @Html.ActionLink("Unlock all doors", "UnlockAllPanelDoors", New With {.siteID = Model.SelectedSiteID, .panelID = Model.SelectedPanelID, .refreshTimer = Model.RefreshTimer})
    </p>
End If
