@ModelType LockDownViewModel
@Code
    ViewData("Title") = "Lockdown"
End Code
<h2>Lockdown</h2>
@Using Html.BeginForm("LockDown", "Status", FormMethod.Post, New With {.id = "lockdown-form"})
    @Html.ValidationSummary(False)
    @<div class="field">
        <label for="SelectedSiteID">Site</label>
        @Html.DropDownList("SelectedSiteID", New SelectList(Model.SiteOptions, "ID", "Name", Model.SelectedSiteID), "")
        <input type="submit" value="Show" />
    </div>
    @<div id="status">
        @Html.Partial("LockdownStatus", Model)
    </div>
    If Model.SelectedSite IsNot Nothing Then
        @<div class="field">
            <input type="checkbox" id="EnableLockdown" name="EnableLockdown" value="true" />
            <label for="EnableLockdown">Lock down the selected panels and locks</label>
            <input type="submit" value="Lock down" />
        </div>
    End If
End Using
