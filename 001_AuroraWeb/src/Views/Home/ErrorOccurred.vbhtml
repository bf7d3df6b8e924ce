@Code
    ViewData("Title") = "Error"
End Code
<h2>Error</h2>
<p>@AuroraWebExtensions.RetrieveResource("GeneralProcessingError")</p>
@If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
    @<p>The database cannot be reached. Please try again later.</p>
End If
