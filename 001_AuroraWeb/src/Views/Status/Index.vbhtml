@Code
    ViewData("Title") = "Status"
End Code
<h2>Status</h2>
<ul class="menu">
    @If User.IsInRole("View-DoorStatus") Then
        @<li>@Html.ActionLink("Door status", "DoorStatus")</li>
        @<li>@Html.ActionLink("E-Plex door status", "EPlexDoorStatus")</li>
        @<li>@Html.ActionLink("Lockdown", "LockDown")</li>
    End If
    @If User.IsInRole("View-FloorStatus") Then
        @<li>@Html.ActionLink("Floor status", "FloorStatus")</li>
    End If
    @If User.IsInRole("View-OnlineTransactions") Then
        @<li>@Html.ActionLink("Online transactions", "OnlineTransactions")</li>
    End If
</ul>
