@ModelType DoorGroupAccessControlViewModel
@Code
    ViewData("Title") = "Door group access levels"
End Code
<h2>@(If(Model.SelectedGroup Is Nothing, "", Model.SelectedGroup.Name))</h2>
@If Model.GroupAccessLevels IsNot Nothing Then
    @<table class="list">
        <tr><th>Reader</th><th>Panel</th><th>Schedule</th></tr>
        @For Each level As Valvivio.DoorGroupAccessLevel In Model.GroupAccessLevels
            @<tr><td>@level.Reader.Name</td><td>@CType(level.Reader.Parent, Valvivio.Panel).Name</td><td>@(If(level.TimeZone.Name = "", "Not applicable", level.TimeZone.Name))</td></tr>
        Next
    </table>
End If
@Html.ActionLink("Door group access levels", "DoorGroupAccessLevels", "GroupAccessLevels", New With {.siteID = Model.SelectedSiteID, .groupID = Model.SelectedGroupID}, Nothing)
