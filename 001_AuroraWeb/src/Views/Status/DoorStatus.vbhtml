@ModelType DoorStatusViewModel
@Code
    ViewData("Title") = "Door status"
End Code
<h2>Door status</h2>
@Html.ValidationSummary(True)
@Using Html.BeginForm("DoorStatus", "Status", FormMethod.Post, New With {.id = "status-form"})
    @<div class="field">
        <label for="SelectedSiteID">Site</label>
        @Html.DropDownList("SelectedSiteID", New SelectList(Model.SiteOptions, "ID", "Name", Model.SelectedSiteID), "")
    </div>
    @<div class="field">
        <label for="SelectedPanelID">Panel</label>
        @Html.DropDownList("SelectedPanelID", New SelectList(Model.Panels, "ID", "Name", Model.SelectedPanelID), "")
    </div>
    @<div class="field">
        <label for="RefreshTimer">Refresh every (seconds)</label>
        @Html.DropDownList("RefreshTimer", New SelectList(Model.RefreshTimerOptions, Model.RefreshTimer))
    </div>
    @<input type="submit" value="Show" />
End Using
<div id="status">
    @Html.Partial("PartialDoorStatus", Model)
</div>
<script type="text/javascript">auroraRefresh("status-form", "status", @Model.RefreshTimer);</script>
