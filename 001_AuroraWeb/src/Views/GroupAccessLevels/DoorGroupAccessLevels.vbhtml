@ModelType DoorGroupAccessControlViewModel
@Code
    ViewData("Title") = "Door group access levels"
End Code
<h2>Door group access levels</h2>
@Using Html.BeginForm("DoorGroupAccessLevels", "GroupAccessLevels", FormMethod.Post)
    @<select name="SelectedSiteID">
        <option value=""></option>
        @For Each site As Valvivio.Site In Model.SiteOptions
            @<option value="@site.ID" @(If(site.ID = Model.SelectedSiteID, "selected", ""))>@site.Name</option>
        Next
    </select>
    @<select name="SelectedGroupID">
        <option value=""></option>
        @For Each group As Valvivio.Group In Model.Groups
            @<option value="@group.ID" @(If(group.ID = Model.SelectedGroupID, "selected", ""))>@group.Name</option>
        Next
    </select>
    @<select name="SelectedPanelID">
        <option value="">All panels</option>
        @For Each panel As Valvivio.ACU In Model.Panels
            @<option value="@panel.ID" @(If(panel.ID = Model.SelectedPanelID, "selected", ""))>@panel.Name</option>
        Next
    </select>
    @<input type="submit" value="Select" />
End Using
@Html.ValidationSummary(False)
@Html.Partial("PartialGroupAccessLevels", Model)
@If Model.SelectedGroup IsNot Nothing Then
    @Html.ActionLink("All doors of the group", "DoorGroupAccessLevelsDetails", "GroupAccessLevels", New With {.siteID = Model.SelectedSiteID, .groupID = Model.SelectedGroupID}, Nothing)
End If
