@ModelType PersonWebViewModel
@Code
    ViewData("Title") = "New person"
End Code
<h2>New person</h2>
@Html.ValidationSummary(True)
@Using Html.BeginForm("CreatePerson", "People", FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.Partial("PersonFields", Model)
End Using
@Html.ActionLink("Back to the search", "Search", "People")
