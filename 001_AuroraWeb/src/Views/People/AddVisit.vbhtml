@ModelType VisitViewModel
@Code
    ViewData("Title") = "New visit"
End Code
<h2>New visit</h2>
@Html.ValidationSummary(False)
@Using Html.BeginForm("AddVisit", "People", New With {.personID = Model.PersonID}, FormMethod.Post)
    @Html.Partial("VisitFields", Model)
End Using
@Html.ActionLink("Back to " & Model.Person.Name, "Details", "People", New With {.id = Model.PersonID}, Nothing)
