@ModelType EPlexDoorStatusViewModel
@Code
    ViewData("Title") = "E-Plex door status"
End Code
<h2>E-Plex door status</h2>
@Html.ValidationSummary(True)
@Using Html.BeginForm("EPlexDoorStatus", "Status", FormMethod.Post, New With {.id = "status-form"})
    @<div class="field">
        <label for="SelectedSiteID">Site</label>
        @Html.DropDownList("SelectedSiteID", New SelectList(Model.SiteOptions, "ID", "Name", Model.SelectedSiteID), "")
    </div>
    @<div class="field">
        <label for="SelectedDoorGroupID">Door group</label>
        @Html.DropDownList("SelectedDoorGroupID", New SelectList(Model.DoorGroups, "ID", "Name", Model.SelectedDoorGroupID), "")
    </div>
    @<div class="field">
        <label for="RefreshTimer">Refresh every (seconds)</label>
        @Html.DropDownList("RefreshTimer", New SelectList(Model.RefreshTimerOptions, Model.RefreshTimer))
    </div>
    @<input type="submit" value="Show" />
End Using
<div id="status">
    @Html.Partial("PartialEPlexDoorStatus", Model)
</div>
<script type="text/javascript">auroraRefresh("status-form", "status", @Model.RefreshTimer);</script>
