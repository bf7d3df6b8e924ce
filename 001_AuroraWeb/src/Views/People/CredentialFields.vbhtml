@ModelType CredentialWebViewModel
@Code
    ' The fields of a credential's form (AddCredential, CopyCredentialSiteSettings, CredentialDetails).
    ' Every field shown is listed in ChangesMade, so what the form posts is what gets saved.
    Dim type As Valvivio.Enums.CredentialType = Model.Type
    ' The credential types whose number the binder reads from one CardNumber field (the others post a batch and a number).
    ' The view model files the number's errors of most of these types under the batch keys, so that field shows both.
    Dim singleNumber As Boolean = type = Valvivio.Enums.CredentialType.EmergencyInformation OrElse type = Valvivio.Enums.CredentialType.PivClass OrElse type = Valvivio.Enums.CredentialType.ScramblePAD OrElse
        (type = Valvivio.Enums.CredentialType.Aurora AndAlso Model.CardFormat IsNot Nothing AndAlso Model.CardFormat.FacilityCodeLength = 0) OrElse type = Valvivio.Enums.CredentialType.PermitCard
    Dim changes As New List(Of String)({"CardNumber", "BatchNumber", "BatchCardNumber", "PINNumber", "Description", "IsActive", "HasLockdownAccess"})
    For siteIndex As Integer = 0 To Model.SettingsBySite.Count - 1
        For Each field As String In {"IsTemporary", "LimitedUses", "ValidFromDate", "ValidToDate", "ValidFromTime", "ValidToTime", "TemporaryGroup", "EnableDeadboltOverride", "EnablePresent2DoorToggle"}
            changes.Add(String.Format("SettingsBySite[{0}].{1}", siteIndex, field))
        Next
        changes.Add(String.Format("AssignedGroups_{0}_{1}", Model.CredentialID, Model.SettingsBySite(siteIndex).SiteID))
    Next
End Code
@Html.Hidden("Parent.ID", Model.PersonID)
@Html.Hidden("CredentialID", Model.CredentialID)
@Html.Hidden("CardFormatID", Model.CardFormatID)
@Html.Hidden("Type", Model.Type)
@Html.Hidden("SelectedSiteIndex", Model.SelectedSiteIndex)
@Html.Hidden("ChangesMade", String.Join(",", changes))
<fieldset>
    <legend>@Model.Type credential of @Model.Parent.Name</legend>
    @If singleNumber Then
        @<div class="field"><label for="CardNumber">Card number</label> @Html.TextBox("CardNumber", Model.CardNumber) @Html.ValidationMessage("CardNumber") @Html.ValidationMessage("BatchCardNumber")</div>
    Else
        @<div class="field"><label for="BatchNumber">Batch</label> @Html.TextBox("BatchNumber", Model.BatchNumber)
            <label for="BatchCardNumber">Card number</label> @Html.TextBox("BatchCardNumber", Model.BatchCardNumber) @Html.ValidationMessage("BatchCardNumber") @Html.ValidationMessage("CardNumber")</div>
    End If
    <div class="field"><label for="PINNumber">PIN</label> @Html.TextBox("PINNumber", Model.PINNumber)</div>
    <div class="field"><label for="Description">Description</label> @Html.TextBox("Description", Model.Description)</div>
    <div class="field">@Html.CheckBox("IsActive", Model.IsActive) <label for="IsActive">Active</label>
        @Html.CheckBox("HasLockdownAccess", Model.HasLockdownAccess) <label for="HasLockdownAccess">Lockdown access</label></div>
</fieldset>
@For siteIndex As Integer = 0 To Model.SettingsBySite.Count - 1
    Dim settings As CredentialSettingsBySiteWebViewModel = Model.SettingsBySite(siteIndex)
    Dim prefix As String = String.Format("SettingsBySite[{0}].", siteIndex)
    @<fieldset>
        <legend>@settings.Site.Name</legend>
        @Html.Hidden(prefix & "SiteID", settings.SiteID)
        @Html.Hidden(prefix & "CredentialID", Model.CredentialID)
        <div class="field">@Html.CheckBox(prefix & "IsAssignedToSite", settings.IsAssignedToSite) <label>Assigned to the site</label></div>
        <div class="field">Groups:
            @For Each group As Valvivio.Group In settings.GroupOptions
                @<label><input type="checkbox" name="@String.Format("AssignedGroups_{0}_{1}", Model.CredentialID, settings.SiteID)" value="@group.ID" @(If(settings.AssignedGroupIDs.Contains(group.ID), "checked", "")) /> @group.Name</label>
            Next
            @Html.ValidationMessage(prefix & "AssignedGroups")
        </div>
        <div class="field">@Html.CheckBox(prefix & "IsTemporary", settings.IsTemporary) <label>Temporary</label>
            <label>Limited uses</label> @Html.TextBox(prefix & "LimitedUses", settings.LimitedUses) @Html.ValidationMessage(prefix & "LimitedUses")</div>
        @For Each bound As String In {"From", "To"}
            Dim value As Date? = If(bound = "From", settings.ValidFrom, settings.ValidTo)
            @<div class="field"><label>Valid @bound.ToLower() (MM/dd/yyyy, hour, minute)</label>
                @Html.TextBox(prefix & "Valid" & bound & "Date", If(value.HasValue, value.Value.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), ""))
                @Html.DropDownList(prefix & "Valid" & bound & "Time", New SelectList(Enumerable.Range(0, 24), If(value.HasValue, value.Value.Hour, 0)))
                @Html.DropDownList(prefix & "Valid" & bound & "Time", New SelectList(Enumerable.Range(0, 60), If(value.HasValue, value.Value.Minute, 0)))
                @Html.ValidationMessage(prefix & "Valid" & bound)</div>
        Next
        @If Valvivio.SoftwareRegistration.IsLicensedFor(Valvivio.Enums.LicenseType.TemporaryGroup) Then
            @<div class="field"><label>Temporary group</label>
                <select name="@(prefix)TemporaryGroup">
                    <option value="@Guid.Empty"></option>
                    @For Each group As Valvivio.Group In settings.GroupOptions
                        @<option value="@group.ID" @(If(group.ID = settings.TemporaryGroupID, "selected", ""))>@group.Name</option>
                    Next
                </select></div>
        End If
        @If type = Valvivio.Enums.CredentialType.Aurora Then
            @<div class="field">@Html.CheckBox(prefix & "EnableDeadboltOverride", settings.EnableDeadboltOverride) <label>Deadbolt override</label>
                @Html.CheckBox(prefix & "EnablePresent2DoorToggle", settings.EnablePresent2DoorToggle) <label>Present twice to toggle the door</label></div>
        End If
        <p>Best rooms: @String.Join(", ", settings.AssignedToRooms) @settings.EncodingDetails</p>
    </fieldset>
Next
<fieldset>
    <legend>Copy one site's settings to other sites</legend>
    <select name="CredentialSiteSettingsToCopySiteID">
        <option value="@Guid.Empty"></option>
        @For Each settings As CredentialSettingsBySiteWebViewModel In Model.SettingsBySite
            @<option value="@settings.SiteID">@settings.Site.Name</option>
        Next
    </select>
    <label>Groups</label> @Html.DropDownList("GroupPasteBehaviour", New SelectList(Model.CopyBehaviourOptions, Model.GroupPasteBehaviour))
    <label>Temporary options</label> @Html.DropDownList("TempOptionsPasteBehaviour", New SelectList(Model.CopyBehaviourOptions, Model.TempOptionsPasteBehaviour))
    <label>Best rooms</label> @Html.DropDownList("BESTPasteBehaviour", New SelectList(Model.BESTCopyBehaviourOptions, Model.BESTPasteBehaviour))
    <div class="field">To:
        @For Each settings As CredentialSettingsBySiteWebViewModel In Model.SettingsBySite
            @<label><input type="checkbox" name="CopyCredentailSiteSettingsToSiteIDs" value="@settings.SiteID" /> @settings.Site.Name</label>
        Next
    </div>
    @If Model.Credential.IsNew Then
        @<button type="submit" formaction="@Url.Action("CopyCredentialSiteSettings", "People")">Copy</button>
    End If
</fieldset>
<input type="submit" value="Save" />
<button type="submit" name="RefreshOnly" value="true">Reload</button>
