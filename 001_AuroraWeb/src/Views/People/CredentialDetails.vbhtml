@ModelType CredentialWebViewModel
@Code
    ViewData("Title") = "Credential"
End Code
<h2>Credential @Model.CardNumber</h2>
@Html.ValidationSummary(True)
@Using Html.BeginForm("CredentialDetails", "People", FormMethod.Post)
    @Html.Partial("CredentialFields", Model)
End Using
@Html.ActionLink("Reload", "RefreshCredentials", "People", New With {.personID = Model.PersonID, .credentialID = Model.CredentialID}, Nothing) |
@Html.ActionLink("Back to " & Model.Parent.Name, "Details", "People", New With {.id = Model.PersonID}, Nothing)
