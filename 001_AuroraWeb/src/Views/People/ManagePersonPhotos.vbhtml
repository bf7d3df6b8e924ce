@ModelType PersonWebViewModel
@Code
    ViewData("Title") = "Photos"
End Code
<h2>Photos of @Model.Name</h2>
@Html.ValidationSummary(True)
@If Model.DefaultPhoto IsNot Nothing Then
    @<p><img src="@Url.Action("PersonDefaultThumbnail", "People", New With {.personID = Model.ID})" alt="@Model.Name" /></p>
End If
@Using Html.BeginForm("ManagePersonPhotos", "People", New With {.id = Model.ID}, FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.Hidden("ID", Model.ID)
    @Html.Partial("PersonPhotos", Model)
    @<input type="submit" value="Save" />
End Using
@Html.ActionLink("Back to " & Model.Name, "Details", "People", New With {.id = Model.ID}, Nothing)
