@ModelType MobileCredentialWebViewModel
@Code
    ViewData("Title") = "New mobile credential"
End Code
<h2>New mobile credential for @Model.Person.Name</h2>
@Html.ValidationSummary(False)
@Using Html.BeginForm("AddMobileCredential", "People", FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.Hidden("PersonID", Model.PersonID)
    @Html.Hidden("CredentialType", Model.CredentialType)
    @<div class="field"><label for="File">Mobile credential file (.kbmc)</label> <input type="file" id="File" name="File" /></div>
    If Model.MobileCredentialOptions IsNot Nothing Then
        For Each credential As Valvivio.MobileBLECredentialFile.Credential In Model.MobileCredentialOptions
            @<div class="field"><label><input type="radio" name="CredentialNumber" value="@credential.OemInfo" @(If(credential.Exists, "disabled", "")) @(If(String.Equals(credential.OemInfo, Model.CredentialNumber, StringComparison.OrdinalIgnoreCase), "checked", "")) /> @credential.OemInfo</label></div>
        Next
        @<button type="submit" name="ProceedWithAddMobileCredential" value="true">Add the selected credential</button>
    End If
    @<input type="submit" value="Upload" />
End Using
@Html.ActionLink("Back to " & Model.Person.Name, "Details", "People", New With {.id = Model.PersonID}, Nothing)
