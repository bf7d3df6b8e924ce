@ModelType System.Web.Mvc.HandleErrorInfo
@Code
    ViewData("Title") = "Error"
End Code
<h2>Error</h2>
<p>@AuroraWebExtensions.RetrieveResource("GeneralProcessingError")</p>
