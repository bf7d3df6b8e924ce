Imports System.Resources

''' <summary>
''' Texts of the business layer (Resources/Strings.resx, by UI culture).
''' </summary>
Public Class Utils
    Private Shared ReadOnly _resources As New ResourceManager("Valvivio.Strings", GetType(Utils).Assembly)

    Public Shared Function GetResource(key As String) As String
        Return If(_resources.GetString(key), key)
    End Function
End Class
