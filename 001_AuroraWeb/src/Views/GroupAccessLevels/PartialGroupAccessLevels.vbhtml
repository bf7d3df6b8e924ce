@ModelType Object
@* The same partial answers the door, E-Plex and elevator pages: it shows the grid of the model it gets. *@
@If TypeOf Model Is DoorGroupAccessControlViewModel Then
    @Html.Partial("DoorGroupAccessLevelsGrid", Model)
ElseIf TypeOf Model Is EPlexGroupAccessControlViewModel Then
    @Html.Partial("EPlexGroupAccessLevelsGrid", Model)
ElseIf TypeOf Model Is ElevatorGroupAccessControlViewModel Then
    @Html.Partial("ElevatorGroupAccessLevelsGrid", Model)
End If
