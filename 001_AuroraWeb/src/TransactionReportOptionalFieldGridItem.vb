' Select-list entry that also carries an optional field's ID and name.
Imports System.Web.Mvc
Public Class TransactionReportOptionalFieldGridItem
    Inherits SelectListItem

    Public Property OptionalFieldID As Guid

    Public Property OptionalFieldName As String

End Class
