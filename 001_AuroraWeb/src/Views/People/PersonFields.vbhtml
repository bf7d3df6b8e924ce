@ModelType PersonWebViewModel
@Code
    ' The fields of a person's form (CreatePerson, Details). Every field shown is listed in
    ' ChangesMade, so what the form posts is what gets saved.
    Dim middleNameEnabled As Boolean = Valvivio.ApplicationSettings.AppSettings.MiddleNameEnabled
    Dim customIdentifier As Valvivio.CustomPersonIdentifierSetting = Valvivio.ApplicationSettings.AppSettings.CustomPersonIdentifier
    Dim changes As New List(Of String)({"GivenName", "Surname", "Email", "Comment", "IsActive", "Accessibility", "TypeID"})
    If middleNameEnabled Then changes.Add("MiddleName")
    If customIdentifier.IsEnabled Then changes.Add("CustomUniqueIdentifier")
    For siteIndex As Integer = 0 To Model.EnrolledSites.Count - 1
        changes.Add(String.Format("EnrolledSites[{0}].IsEnrolledInSite", siteIndex))
        changes.Add(String.Format("EnrolledSites[{0}].IntrusionUser", siteIndex))
        For fieldIndex As Integer = 0 To Model.EnrolledSites(siteIndex).SiteFields.Count - 1
            changes.Add(String.Format("EnrolledSites[{0}].SiteFields[{1}].Value", siteIndex, fieldIndex))
        Next
    Next
    For fieldIndex As Integer = 0 To Model.CommonFields.Count - 1
        changes.Add(String.Format("CommonFields[{0}].Value", fieldIndex))
    Next
End Code
@Html.Hidden("ID", Model.ID)
@Html.Hidden("SelectedTab", Model.SelectedTab)
@Html.Hidden("SelectedSiteOptFieldExpanderIndex", Model.SelectedSiteOptFieldExpanderIndex)
@Html.Hidden("ChangesMade", String.Join(",", changes))
<fieldset id="general-info-tab">
    <legend>General information</legend>
    <div class="field"><label for="GivenName">Given name</label> @Html.TextBox("GivenName", Model.GivenName) @Html.ValidationMessage("GivenName")</div>
    @If middleNameEnabled Then
        @<div class="field"><label for="MiddleName">Middle name</label> @Html.TextBox("MiddleName", Model.MiddleName)</div>
    End If
    <div class="field"><label for="Surname">Surname</label> @Html.TextBox("Surname", Model.Surname) @Html.ValidationMessage("Surname")</div>
    @If customIdentifier.IsEnabled Then
        @<div class="field"><label for="CustomUniqueIdentifier">@customIdentifier.Name</label> @Html.TextBox("CustomUniqueIdentifier", Model.CustomUniqueIdentifier)</div>
    End If
    <div class="field">
        <label for="TypeID">Type</label>
        <select id="TypeID" name="TypeID">
            @For Each personType As Valvivio.PersonType In Valvivio.ApplicationSettings.PersonTypes
                @<option value="@personType.ID" @(If(personType.ID = Model.TypeID, "selected", ""))>@personType.Name</option>
            Next
        </select>
    </div>
    <div class="field"><label for="Email">E-mail</label> @Html.TextBox("Email", Model.Email) @Html.ValidationMessage("Email")</div>
    <div class="field"><label for="Comment">Comment</label> @Html.TextArea("Comment", Model.Comment)</div>
    <div class="field">@Html.CheckBox("IsActive", Model.IsActive) <label for="IsActive">Active</label>
        @Html.CheckBox("Accessibility", Model.Accessibility) <label for="Accessibility">Accessibility</label></div>
</fieldset>
<fieldset id="site-enrollment-tab">
    <legend>Sites</legend>
    <table class="list">
        <tr><th>Site</th><th>Enrolled</th><th>Intrusion user</th></tr>
        @For siteIndex As Integer = 0 To Model.EnrolledSites.Count - 1
            Dim siteSettings As PersonSettingsBySiteViewModel = Model.EnrolledSites(siteIndex)
            Dim prefix As String = String.Format("EnrolledSites[{0}].", siteIndex)
            @<tr>
                <td>@Html.Hidden(prefix & "SiteEnrollment.SiteID", siteSettings.SiteID)@siteSettings.Site.Name</td>
                <td>@Html.CheckBox(prefix & "IsEnrolledInSite", siteSettings.IsEnrolledInSite)</td>
                <td>@Html.TextBox(prefix & "IntrusionUser", siteSettings.IntrusionUser) @Html.ValidationMessage(prefix & "IntrusionUser")</td>
            </tr>
        Next
    </table>
</fieldset>
<fieldset id="optional-fields-tab">
    <legend>Optional fields</legend>
    @For fieldIndex As Integer = 0 To Model.CommonFields.Count - 1
        Dim prefix As String = String.Format("CommonFields[{0}].", fieldIndex)
        @<div class="field">@Html.Hidden(prefix & "OptionalField.ID", Model.CommonFields(fieldIndex).OptionalField.ID)
            <label>@Model.CommonFields(fieldIndex).OptionalField.Name</label> @Html.TextBox(prefix & "Value", Model.CommonFields(fieldIndex).Value) @Html.ValidationMessage(prefix & "Value")</div>
    Next
    @For siteIndex As Integer = 0 To Model.EnrolledSites.Count - 1
        Dim siteSettings As PersonSettingsBySiteViewModel = Model.EnrolledSites(siteIndex)
        Dim prefix As String = String.Format("EnrolledSites[{0}].", siteIndex)
        @Html.Hidden(prefix & "Site.ID", siteSettings.SiteID)
        If siteSettings.IsEnrolledInSite AndAlso siteSettings.SiteFields.Count > 0 Then
            @<h4>@siteSettings.Site.Name</h4>
            For fieldIndex As Integer = 0 To siteSettings.SiteFields.Count - 1
                Dim fieldPrefix As String = String.Format("{0}SiteFields[{1}].", prefix, fieldIndex)
                @<div class="field">@Html.Hidden(fieldPrefix & "OptionalField.ID", siteSettings.SiteFields(fieldIndex).OptionalField.ID)
                    <label>@siteSettings.SiteFields(fieldIndex).OptionalField.Name</label> @Html.TextBox(fieldPrefix & "Value", siteSettings.SiteFields(fieldIndex).Value)</div>
            Next
        End If
    Next
</fieldset>
@Html.Partial("PersonPhotos", Model)
<input type="submit" value="Save" />
<button type="submit" name="RefreshOnly" value="true">Reload</button>
