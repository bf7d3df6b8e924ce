@Code
    ViewData("Title") = "Reports"
End Code
<h2>Reports</h2>
<ul class="menu">
    <li>@Html.ActionLink(AuroraWebExtensions.RetrieveResource("TransactionReport"), "TransactionReport", "Reports")</li>
</ul>
