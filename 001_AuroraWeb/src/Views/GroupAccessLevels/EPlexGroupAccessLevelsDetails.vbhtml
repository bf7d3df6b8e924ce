@ModelType EPlexGroupAccessControlViewModel
@Code
    ViewData("Title") = "E-Plex group access levels"
    Dim levels As IEnumerable(Of Valvivio.EPlexGroupAccessLevel) = Nothing
    If Model.SelectedSite IsNot Nothing AndAlso Model.SelectedGroup IsNot Nothing Then
        levels = Model.SelectedSite.EPlexGroupAccessLevels.Where(Function(l) l.Group.ID = Model.SelectedGroupID).OrderBy(Function(l) l.EPlexDoor.Name)
    End If
End Code
<h2>@(If(Model.SelectedGroup Is Nothing, "", Model.SelectedGroup.Name))</h2>
@If levels IsNot Nothing Then
    @<table class="list">
        <tr><th>E-Plex door</th><th>Door group</th><th>Schedule</th></tr>
        @For Each level As Valvivio.EPlexGroupAccessLevel In levels
            @<tr><td>@level.EPlexDoor.Name</td><td>@CType(level.EPlexDoor.Parent, Valvivio.DoorGroup).Name</td><td>@(If(level.TimeZone.Name = "", "Not applicable", level.TimeZone.Name))</td></tr>
        Next
    </table>
End If
@Html.ActionLink("E-Plex group access levels", "EPlexGroupAccessLevels", "GroupAccessLevels", New With {.siteID = Model.SelectedSiteID, .groupID = Model.SelectedGroupID}, Nothing)
