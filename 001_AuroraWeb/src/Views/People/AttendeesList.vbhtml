@ModelType Valvivio.Visit
<ul class="attendees">
    @If Model IsNot Nothing Then
        For Each attendee As Valvivio.Person In Model.Attendees
            @<li>@attendee.Name</li>
        Next
    End If
</ul>
