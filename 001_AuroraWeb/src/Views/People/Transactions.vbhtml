@ModelType IEnumerable(Of Valvivio.Transaction)
<table class="list">
    <tr><th>Date</th><th>Type</th><th>Location</th><th>Credential</th></tr>
    @For Each transaction As Valvivio.Transaction In Model
        @<tr>
            <td>@transaction.Date.ToString("g")</td>
            <td>@CType(transaction.Type, Valvivio.Enums.TransactionType)</td>
            <td>@transaction.Location</td>
            <td>@transaction.CredentialNumber</td>
        </tr>
    Next
</table>
