Imports System.Web.Mvc
''' <summary>
''' Select-list entry pairing a Valvivio Device with a Valvivio TimeZone.
''' </summary>
Public Class GroupAccessLevelGridItem
    Inherits SelectListItem

    Public Property Device As Valvivio.Device
    Public Property TimeZone As Valvivio.TimeZone

End Class
