Imports System.IO
Imports System.Web.Mvc
Imports Valvivio.Data.DataController

Namespace AuroraWeb
    Public Class AuroraImagesController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Serves a file from the Images folder. Both paths are made absolute and the folder gets a
        ''' trailing separator, so a name such as "..\Web.config", or one reaching a sibling folder
        ''' whose name starts with "Images", returns 404. Names ending in jpg or jpeg are sent as
        ''' JPEG, and everything else as PNG.
        ''' </summary>
        <HttpGet()> _
        Public Function Index(ByVal name As String) As ActionResult
            Dim imagesFolder As String = Path.GetFullPath(Server.MapPath("~/Images"))
            If Not imagesFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then imagesFolder &= Path.DirectorySeparatorChar
            Dim filePath As String = Path.GetFullPath(Path.Combine(imagesFolder, name))
            If Not filePath.StartsWith(imagesFolder, StringComparison.OrdinalIgnoreCase) Then
                Return HttpNotFound()
            End If
            Dim contentType As String = "image/png"

            If name.EndsWith("jpg", StringComparison.OrdinalIgnoreCase) Or name.EndsWith("jpeg", StringComparison.OrdinalIgnoreCase) Then
                contentType = "image/jpeg"
            End If

            Return File(filePath, contentType)
        End Function

    End Class
End Namespace
