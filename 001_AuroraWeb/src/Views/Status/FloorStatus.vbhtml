@ModelType FloorStatusViewModel
@Code
    ViewData("Title") = "Floor status"
End Code
<h2>Floor status</h2>
@Html.ValidationSummary(True)
@Using Html.BeginForm("FloorStatus", "Status", FormMethod.Post, New With {.id = "status-form"})
    @<div class="field">
        <label for="SelectedSiteID">Site</label>
        @Html.DropDownList("SelectedSiteID", New SelectList(Model.SiteOptions, "ID", "Name", Model.SelectedSiteID), "")
    </div>
    @<div class="field">
        <label for="SelectedBankID">Elevator bank</label>
        @Html.DropDownList("SelectedBankID", New SelectList(Model.Banks, "ID", "Name", Model.SelectedBankID), "")
    </div>
    @<div class="field">
        <label for="RefreshTimer">Refresh every (seconds)</label>
        @Html.DropDownList("RefreshTimer", New SelectList(Model.RefreshTimerOptions, Model.RefreshTimer))
    </div>
    @<input type="submit" value="Show" />
End Using
<div id="status">
    @Html.Partial("PartialFloorStatus", Model)
</div>
<script type="text/javascript">auroraRefresh("status-form", "status", @Model.RefreshTimer);</script>
