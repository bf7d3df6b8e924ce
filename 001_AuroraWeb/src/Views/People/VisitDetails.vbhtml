@ModelType VisitViewModel
@Code
    ViewData("Title") = "Visit"
End Code
<h2>Visit</h2>
@Html.ValidationSummary(False)
@Using Html.BeginForm("VisitDetails", "People", New With {.personID = Model.PersonID, .visitID = Model.VisitID}, FormMethod.Post)
    @Html.Partial("VisitFields", Model)
End Using
@Html.ActionLink("Back to " & Model.Person.Name, "Details", "People", New With {.id = Model.PersonID}, Nothing)
