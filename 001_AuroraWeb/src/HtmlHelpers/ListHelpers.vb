' Plain ID/name list items and a SelectListItem subtype for building dropdowns; the parameterless
' constructors supply the NotAssigned resource text with Guid.Empty as ID.
Imports System.Runtime.CompilerServices
Imports System.Web.Mvc

Namespace HtmlHelpers
Public Class NullableListItem
    ''' <summary>
    ''' Starts as Guid.Empty, not Nothing, in both constructors.
    ''' </summary>
    Property ID As Guid? = Guid.Empty
    Property Name As String

    Public Sub New()
        Name = AuroraWebExtensions.RetrieveResource("NotAssigned")
    End Sub
    Public Sub New(nullValueText As String)
        Name = nullValueText
    End Sub

End Class

Public Class GroupListItem
    Property ID As Guid?
    Property Name As String

    Public Sub New()
        ID = Guid.Empty
        Name = AuroraWebExtensions.RetrieveResource("NotAssigned")
    End Sub

    Public Sub New(groupItem As Valvivio.Group)
        ID = groupItem.ID
        ' A group named Lobby with number 3 displays as "Lobby (#3)".
        Name = $"{groupItem.Name} (#{groupItem.Number})"
    End Sub
End Class

Public Class CustomSelectListItem
    Inherits SelectListItem

    Public Property Enabled As Boolean = True
    Public Property HideOption As Boolean = False

End Class


End Namespace
