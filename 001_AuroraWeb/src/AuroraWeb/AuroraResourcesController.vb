Imports System.IO
Imports System.Web.Mvc

Namespace AuroraWeb
    Public Class AuroraResourcesController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Maps the virtual url to a physical file and serves it only when its extension is .js or
        ''' .css, compared without regard to case, returning 404 for anything else. A .css file is
        ''' sent as text/css and a .js file as text/javascript.
        ''' </summary>
        <HttpGet()> _
        Function Index(ByVal url As String) As ActionResult
            Dim path As String = Server.MapPath(url)
            Dim extension As String = System.IO.Path.GetExtension(path)
            If Not (String.Equals(extension, ".js", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(extension, ".css", StringComparison.OrdinalIgnoreCase)) Then
                Return HttpNotFound()
            End If
            Dim contentType As String = "text/javascript"

            If String.Equals(extension, ".css", StringComparison.OrdinalIgnoreCase) Then
                contentType = "text/css"
            End If

            Return File(path, contentType)
        End Function

    End Class
End Namespace
