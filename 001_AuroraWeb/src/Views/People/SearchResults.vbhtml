@ModelType PeopleSearchViewModel
@If Model.People IsNot Nothing Then
    @<p>@Model.PeoplePagingMetaData</p>
    @<table class="list">
        <tr>@If Model.SearchCriteria.ShowImages Then
                @<th></th>
            End If<th>Surname</th><th>Given name</th><th>Type</th><th>Active</th><th></th></tr>
        @For Each person As Valvivio.Person In Model.People
            @<tr>
                @If Model.SearchCriteria.ShowImages Then
                    @<td><img src="@Url.Action("SmallPersonDefaultThumbnail", "People", New With {.personID = person.ID})" alt="" /></td>
                End If
                <td>@Html.ActionLink(If(String.IsNullOrEmpty(person.Surname), "-", person.Surname), "Details", "People", New With {.id = person.ID}, Nothing)</td>
                <td>@person.GivenName</td>
                <td>@(If(person.Type Is Nothing, "", person.Type.Name))</td>
                <td>@(If(person.IsActive, "yes", "no"))</td>
                <td>@If User.IsInRole("Delete-People") Then
                        Using Html.BeginForm("DeletePerson", "People", New With {.id = person.ID}, FormMethod.Post)
                            @Html.AntiForgeryToken()
                            @<input type="submit" value="Delete" />
                        End Using
                    End If</td>
            </tr>
        Next
    </table>
End If
