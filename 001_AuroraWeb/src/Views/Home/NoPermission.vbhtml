@Code
    ViewData("Title") = "No permission"
End Code
<h2>No permission</h2>
<p>@AuroraWebExtensions.RetrieveResource("NoAccessToFeature")</p>
