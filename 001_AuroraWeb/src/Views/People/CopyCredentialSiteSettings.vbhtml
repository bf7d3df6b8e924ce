@ModelType CredentialWebViewModel
@Code
    ViewData("Title") = "New credential"
End Code
@* The new credential with the copied site settings, to check and save. *@
@Html.Partial("AddCredential", Model)
