@ModelType TransactionReportViewModel
@Code
    ViewData("Title") = AuroraWebExtensions.RetrieveResource("TransactionReport")
End Code
<h2>@AuroraWebExtensions.RetrieveResource("TransactionReport")</h2>
@If Model.IncludeReportSettings Then
    @<p class="report-settings">@Model.ReportSettings</p>
End If
@If Model.Transactions IsNot Nothing Then
    @<table class="report">
        <tr>
            @For Each column As System.Data.DataColumn In Model.Transactions.Columns
                @<th>@column.ColumnName</th>
            Next
        </tr>
        @For Each row As System.Data.DataRow In Model.Transactions.Rows
            @<tr>
                @For Each value As Object In row.ItemArray
                    @<td>@(If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(value)))</td>
                Next
            </tr>
        Next
    </table>
    @<p>@Model.Transactions.Rows.Count transactions</p>
End If
@Html.ActionLink(AuroraWebExtensions.RetrieveResource("TransactionReport"), "TransactionReport", "Reports", New With {.siteID = Model.SelectedSiteID}, Nothing)
