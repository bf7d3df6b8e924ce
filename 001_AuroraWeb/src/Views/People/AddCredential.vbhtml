@ModelType CredentialWebViewModel
@Code
    ViewData("Title") = "New credential"
End Code
<h2>New credential</h2>
@Html.ValidationSummary(True)
@Using Html.BeginForm("AddCredential", "People", FormMethod.Post)
    @Html.Partial("CredentialFields", Model)
End Using
@Html.ActionLink("Back to " & Model.Parent.Name, "Details", "People", New With {.id = Model.PersonID}, Nothing)
