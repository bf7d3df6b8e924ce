' Select-list entry carrying a device data row and a time zone data row.
Imports System.Web.Mvc
Imports System.Web
Imports System.Data
Public Class TransactionReportDeviceGridItem
    Inherits SelectListItem

    Public Property Device As DataRow
    Public Property TimeZone As DataRow

End Class
