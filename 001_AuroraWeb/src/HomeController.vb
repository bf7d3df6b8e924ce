' Serves the main site pages and the shared error landings. Index, People, Status and Reports are
' gated by role attributes, and they also check that the user is an authenticated
' ValvivioPrincipal, sending anyone else to Account/LogOn. People and Status only forward to their
' own controllers' Index actions. NotFound, NoPermission and ErrorOccurred can redirect to Index
' with a localized message in the errorMessage route value. Index then shows that message as a
' model error. CustomEnterpriseLogo returns image bytes, falling back to a bundled image
' re-encoded as JPEG.
Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Mvc
Imports Valvivio
Imports Valvivio.ErrorManagement
Imports AuroraWeb.HtmlHelpers

<ErrorHandlerLogging()>
Public Class HomeController
    Inherits Controller

    <AccessDeniedToLoginAuthorize(Roles:="IsWebEnabled")>
    Function Index(Optional ByVal errorMessage As String = "") As ActionResult
        ' Only an authenticated ValvivioPrincipal gets the view. Any other user goes to logon.
        If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
            ' The empty key makes this a model-level error rather than one tied to a field. The
            ' message comes from the redirects in NotFound, NoPermission and ErrorOccurred.
            If Not String.IsNullOrEmpty(errorMessage) Then ModelState.AddModelError("", errorMessage)
            Return View()
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    Function About() As ActionResult
        Return View()
    End Function

    <AccessDeniedToLoginAuthorize(Roles:="IsWebEnabled")>
    <ValvivioAuthorize(Roles:="View-People")>
    Function People() As ActionResult
        ' This is the same principal check as Index, but on success it redirects to the People
        ' controller instead of rendering a view here.
        If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
            Return RedirectToAction("Index", "People")
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    <AccessDeniedToLoginAuthorize(Roles:="IsWebEnabled")>
    <ValvivioAuthorize(Roles:="View-Status")>
    Function Status() As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
            Return RedirectToAction("Index", "Status")
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    <AccessDeniedToLoginAuthorize(Roles:="IsWebEnabled")>
    <ValvivioAuthorize(Roles:="CanRunReports")>
    Function Reports() As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
            Return View()
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    Function CustomEnterpriseLogo() As ActionResult
        Try
            ' The custom logo bytes are returned unchanged with a JPEG content type, whatever
            ' their real format.
            If Utils.HasCustomLogo Then
                Dim b() As Byte = Utils.AuroraCustomLogo

                Return File(b, "image/jpeg")
            Else
                ' The default PNG is decoded and saved as JPEG, so this branch's bytes match the
                ' image/jpeg content type it sends.
                Using i As Image = System.Drawing.Image.FromFile(Server.MapPath("~/Images/NormalImage.png"))
                    Dim ms = New MemoryStream
                    Call i.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                    Return File(ms.ToArray, "image/jpeg")
                End Using
            End If
        Catch ex As Exception
            ' Any failure is logged and answered with the default image, including a failure while
            ' reading the custom logo. If loading the default image also throws, the exception
            ' leaves the action.
            LogError(ex.ToString)
            Using i As Image = System.Drawing.Image.FromFile(Server.MapPath("~/Images/NormalImage.png"))
                Dim ms = New MemoryStream
                Call i.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                Return File(ms.ToArray, "image/jpeg")
            End Using
        End Try

    End Function
    Public Function NotFound(Optional displayMain As Boolean = True) As ActionResult
        If displayMain = True Then

            ' The anonymous object becomes the errorMessage query value bound to Index's
            ' parameter. With displayMain False, this action's own view is rendered instead.
            Return RedirectToAction("Index", "Home", New With {.errorMessage = RetrieveResource("FeatureNotFound")})
        Else
            Return View()
        End If
    End Function
    Public Function NoPermission(Optional displayMain As Boolean = True) As ActionResult
        If displayMain = True Then
            Return RedirectToAction("Index", "Home", New With {.errorMessage = RetrieveResource("NoAccessToFeature")})
        Else
            Return View()
        End If
    End Function
    Public Function ErrorOccurred(Optional displayMain As Boolean = True) As ActionResult
        If displayMain = True Then
            Return RedirectToAction("Index", "Home", New With {.errorMessage = RetrieveResource("GeneralProcessingError")})
        Else
            Return View()
        End If
    End Function

End Class
