@ModelType TransactionViewModel
@Code
    ViewData("Title") = "Transaction"
    Dim item As Valvivio.Transaction = Model.Transaction
    Dim person As Valvivio.Person = Model.Person
End Code
<h2>Transaction</h2>
@If item Is Nothing Then
    @<p>The transaction no longer exists.</p>
Else
    @<table class="grid">
        <tr><th>Date</th><td>@item.Date.ToString("yyyy-MM-dd HH:mm:ss")</td></tr>
        <tr><th>Transaction</th><td>@CType(item.Type, Valvivio.Enums.TransactionType).ToString()</td></tr>
        <tr><th>Location</th><td>@item.Location</td></tr>
        <tr><th>Credential</th><td>@item.CredentialNumber</td></tr>
        <tr><th>Name</th><td>@item.GivenName @item.Surname</td></tr>
        @If person IsNot Nothing Then
            @<tr><th>Person</th><td>@Html.ActionLink(person.GivenName & " " & person.Surname, "Details", "People", New With {.id = person.ID}, Nothing)</td></tr>
        End If
    </table>
End If
<p>@Html.ActionLink("Online transactions", "OnlineTransactions", New With {.siteID = If(item Is Nothing, Guid.Empty, item.Site_ID)})</p>
