@ModelType PersonWebViewModel
@Code
    ViewData("Title") = Model.Name
End Code
<h2>@Model.Name</h2>
@If Not String.IsNullOrEmpty(Request.QueryString("errorMessage")) Then
    @<p class="error">@Request.QueryString("errorMessage")</p>
End If
@Html.ValidationSummary(True)
<p>
    <img src="@Url.Action("PersonDefaultThumbnail", "People", New With {.personID = Model.ID})" alt="@Model.Name" />
    @Html.ActionLink("Photos", "ManagePersonPhotos", "People", New With {.id = Model.ID}, Nothing) |
    @Html.ActionLink("Reload", "Refresh", "People", New With {.id = Model.ID}, Nothing)
    @If User.IsInRole("Delete-People") Then
        Using Html.BeginForm("DeletePerson", "People", New With {.id = Model.ID}, FormMethod.Post)
            @Html.AntiForgeryToken()
            @<input type="submit" value="Delete" />
        End Using
    End If
</p>
@Using Html.BeginForm("Details", "People", New With {.id = Model.ID}, FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.Partial("PersonFields", Model)
End Using

<fieldset id="credential-tab">
    <legend>Credentials</legend>
    <table class="list">
        <tr><th>Type</th><th>Number</th><th>Description</th><th>Active</th><th></th></tr>
        @For Each credential As Valvivio.Credential In Model.Credentials
            @<tr>
                <td>@credential.Type</td>
                <td>@Html.ActionLink(credential.CardNumber, "CredentialDetails", "People", New With {.personID = Model.ID, .credentialID = credential.ID}, Nothing)</td>
                <td>@credential.Description</td>
                <td>@(If(credential.IsActive, "yes", "no"))</td>
                <td>@If User.IsInRole("Delete-Credentials") Then
                        Using Html.BeginForm("DeleteCredential", "People", New With {.personID = Model.ID, .credentialID = credential.ID}, FormMethod.Post)
                            @Html.AntiForgeryToken()
                            @<input type="submit" value="Delete" />
                        End Using
                    End If
                    @If credential.Type = Valvivio.Enums.CredentialType.MobileBLE Then
                        @Html.ActionLink("View key", "ViewMobileCredentialKey", "People", New With {.personID = Model.ID, .credentialID = credential.ID}, Nothing)
                        @Html.ActionLink("E-mail key", "SendMobileCredentialKey", "People", New With {.personID = Model.ID, .credentialID = credential.ID}, Nothing)
                    End If</td>
            </tr>
        Next
    </table>
    @If User.IsInRole("Add-Credentials") Then
        Using Html.BeginForm("AddCredential", "People", FormMethod.Get)
            @Html.Hidden("personID", Model.ID)
            @<select name="credentialType">
                @For Each credentialType As Valvivio.Enums.CredentialType In [Enum].GetValues(GetType(Valvivio.Enums.CredentialType))
                    If credentialType <> Valvivio.Enums.CredentialType.MobileBLE Then
                        @<option value="@credentialType">@credentialType</option>
                    End If
                Next
            </select>
            @<select name="customCardFormatID">
                <option value="@Guid.Empty">Default card format</option>
                @For Each cardFormat As Valvivio.CardFormat In Valvivio.ApplicationSettings.CardFormats
                    @<option value="@cardFormat.ID">@cardFormat.Name</option>
                Next
            </select>
            @<input type="submit" value="Add a credential" />
        End Using
        @Html.ActionLink("Add a mobile credential", "AddMobileCredential", "People", New With {.personID = Model.ID, .credentialType = Valvivio.Enums.CredentialType.MobileBLE, .credentialNumber = ""}, Nothing)
    End If
</fieldset>

<fieldset id="visit-tab">
    <legend>Visits</legend>
    <table class="list">
        <tr><th>Arrival</th><th>Departure</th><th>Status</th><th></th></tr>
        @For Each visit As Valvivio.Visit In Model.Visits
            @<tr>
                <td>@Html.ActionLink(visit.Arrival.ToString("g"), "VisitDetails", "People", New With {.personID = Model.ID, .visitID = visit.ID}, Nothing)</td>
                <td>@(If(visit.Departure.HasValue, visit.Departure.Value.ToString("g"), ""))</td>
                <td>@visit.Status</td>
                <td>@Html.ActionLink("Attendees", "ViewAttendeesList", "People", New With {.personID = Model.ID, .visitID = visit.ID}, Nothing)</td>
            </tr>
        Next
    </table>
    @If User.IsInRole("Add-Visits") Then
        @Html.ActionLink("Schedule a visit", "AddVisit", "People", New With {.personID = Model.ID}, Nothing)
    End If
</fieldset>

<fieldset id="transactions-tab">
    <legend>Transactions</legend>
    @Html.ActionLink("Reload", "RefreshTransactions", "People", New With {.personID = Model.ID}, Nothing)
    @Html.Partial("Transactions", Model.Transactions)
</fieldset>
@Html.ActionLink("Back to the search", "Search", "People")
