@Code
    ViewData("Title") = "Home"
End Code
<h2>Main menu</h2>
@Html.ValidationSummary(True)
<ul class="menu">
    @If User.IsInRole("View-People") Then
        @<li>@Html.ActionLink("People", "People", "Home")</li>
    End If
    @If User.IsInRole("View-Status") Then
        @<li>@Html.ActionLink("Status", "Status", "Home")</li>
    End If
    @If User.IsInRole("View-DoorStatus") Then
        @<li>@Html.ActionLink("Door status", "DoorStatus", "Status")</li>
        @<li>@Html.ActionLink("E-Plex door status", "EPlexDoorStatus", "Status")</li>
        @<li>@Html.ActionLink("Lockdown", "LockDown", "Status")</li>
    End If
    @If User.IsInRole("View-FloorStatus") Then
        @<li>@Html.ActionLink("Floor status", "FloorStatus", "Status")</li>
    End If
    @If User.IsInRole("View-OnlineTransactions") Then
        @<li>@Html.ActionLink("Online transactions", "OnlineTransactions", "Status")</li>
    End If
    @If User.IsInRole("CanRunReports") Then
        @<li>@Html.ActionLink("Reports", "Reports", "Home")</li>
    End If
    @If User.IsInRole("View-TimeZones") Then
        @<li>@Html.ActionLink("Schedules", "Index", "Schedules")</li>
    End If
    @If User.IsInRole("View-GroupAccessLevels") Then
        @<li>@Html.ActionLink("Door group access levels", "DoorGroupAccessLevels", "GroupAccessLevels")</li>
        @<li>@Html.ActionLink("E-Plex group access levels", "EPlexGroupAccessLevels", "GroupAccessLevels")</li>
        @<li>@Html.ActionLink("Elevator group access levels", "ElevatorGroupAccessLevels", "GroupAccessLevels")</li>
    End If
    <li>@Html.ActionLink("Preferences", "UserPreferences", "Account", New With {.returnUrl = Request.RawUrl}, Nothing)</li>
    <li>@Html.ActionLink("Log off", "LogOff", "Account")</li>
</ul>
