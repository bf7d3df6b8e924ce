@ModelType EPlexGroupAccessControlViewModel
@Code
    ViewData("Title") = "E-Plex group access levels"
End Code
<h2>E-Plex group access levels</h2>
@Using Html.BeginForm("EPlexGroupAccessLevels", "GroupAccessLevels", FormMethod.Post)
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
    @<select name="SelectedDoorGroupID">
        <option value=""></option>
        @For Each doorGroup As Valvivio.DoorGroup In Model.DoorGroups
            @<option value="@doorGroup.ID" @(If(doorGroup.ID = Model.SelectedDoorGroupID, "selected", ""))>@doorGroup.Name</option>
        Next
    </select>
    @<input type="submit" value="Select" />
End Using
@Html.ValidationSummary(False)
@Html.Partial("PartialGroupAccessLevels", Model)
@If Model.SelectedGroup IsNot Nothing Then
    @Html.ActionLink("All E-Plex doors of the group", "EPlexGroupAccessLevelsDetails", "GroupAccessLevels", New With {.siteID = Model.SelectedSiteID, .groupID = Model.SelectedGroupID}, Nothing)
End If
