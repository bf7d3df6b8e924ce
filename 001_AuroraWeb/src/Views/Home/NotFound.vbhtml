@Code
    ViewData("Title") = "Not found"
End Code
<h2>Not found</h2>
<p>@AuroraWebExtensions.RetrieveResource("FeatureNotFound")</p>
