@ModelType OnlineTransactionsViewModel
@Code
    Dim transactions As IEnumerable(Of Valvivio.Transaction) = Model.Transactions
End Code
@If transactions IsNot Nothing Then
    @<table class="grid">
        <tr><th>Date</th><th>Transaction</th><th>Location</th><th>Person</th><th>Credential</th><th></th></tr>
        @For Each item As Valvivio.Transaction In transactions
            @<tr>
                <td>@item.Date.ToString("yyyy-MM-dd HH:mm:ss")</td>
                <td>@CType(item.Type, Valvivio.Enums.TransactionType).ToString()</td>
                <td>@item.Location</td>
                <td>@item.GivenName @item.Surname</td>
                <td>@item.CredentialNumber</td>
                <td>@Html.ActionLink("Details", "ViewTransactionDetails", New With {.transID = item.ID})</td>
            </tr>
        Next
    </table>
End If
