@ModelType FloorStatusViewModel
@Code
    Dim bank As Valvivio.Bank = Model.SelectedBank
End Code
@If bank IsNot Nothing Then
    @<table class="grid">
        <tr><th>Floor</th><th>Status</th><th></th></tr>
        @For Each floor As Valvivio.Floor In bank.Floors
            Dim action As Object = New With {.siteID = Model.SelectedSiteID, .bankID = bank.ID, .floorID = floor.ID, .refreshTimer = Model.RefreshTimer}
            @<tr>
                <td>@floor.Name</td>
                <td>@(If(floor.ArmedStatus = Valvivio.Enums.DeviceStatus.Armed, "Secured", If(floor.ArmedStatus = Valvivio.Enums.DeviceStatus.Disarmed, "Unsecured", "Unknown")))</td>
                <td>
                    @Html.ActionLink("Secure", "SecureFloor", action) |
                    @Html.ActionLink("Unsecure", "UnsecureFloor", action)
                    @Using Html.BeginForm("FloorTimedUnlock", "Status", FormMethod.Get)
                        @Html.Hidden("siteID", Model.SelectedSiteID)
                        @Html.Hidden("bankID", bank.ID)
                        @Html.Hidden("floorID", floor.ID)
                        @Html.Hidden("refreshTimer", Model.RefreshTimer)
                        @<input type="text" name="timedUnlockValue" size="4" />
                        @<input type="submit" value="Unsecure for minutes" />
                    End Using
                </td>
            </tr>
        Next
    </table>
    @<p>
        @Html.ActionLink("Secure all floors", "SecureAllBankFloors", New With {.siteID = Model.SelectedSiteID, .bankID = bank.ID, .refreshTimer = Model.RefreshTimer}) |
        @Html.ActionLink("Unsecure all floors", "UnsecureAllBankFloors", New With {.siteID = Model.SelectedSiteID, .bankID = bank.ID, .refreshTimer = Model.RefreshTimer})
    </p>
End If
