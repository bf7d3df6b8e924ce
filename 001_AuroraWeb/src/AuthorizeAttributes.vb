Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Valvivio

''' <summary>
''' Lets in a signed-in ValvivioPrincipal that holds one of the Roles (a comma list). A user who
''' is not signed in is sent to the sign-in page; a signed-in user without the role to the
''' no-permission page. Several attributes on one action must all pass.
''' </summary>
Public Class ValvivioAuthorizeAttribute
    Inherits AuthorizeAttribute

    Protected Overrides Function AuthorizeCore(httpContext As HttpContextBase) As Boolean
        Return TypeOf httpContext.User Is ValvivioPrincipal AndAlso MyBase.AuthorizeCore(httpContext)
    End Function

    Protected Overrides Sub HandleUnauthorizedRequest(filterContext As AuthorizationContext)
        If IsSignedIn(filterContext.HttpContext) Then
            filterContext.Result = NoPermissionResult()
        Else
            filterContext.Result = LogOnResult(filterContext.HttpContext)
        End If
    End Sub

    Friend Shared Function IsSignedIn(httpContext As HttpContextBase) As Boolean
        Return TypeOf httpContext.User Is ValvivioPrincipal AndAlso httpContext.User.Identity.IsAuthenticated
    End Function

    Friend Shared Function NoPermissionResult() As ActionResult
        Return New RedirectToRouteResult(New RouteValueDictionary(New With {.controller = "Home", .action = "NoPermission"}))
    End Function

    Friend Shared Function LogOnResult(httpContext As HttpContextBase) As ActionResult
        Return New RedirectToRouteResult(New RouteValueDictionary(New With {.controller = "Account", .action = "LogOn", .returnUrl = httpContext.Request.RawUrl}))
    End Function
End Class

''' <summary>
''' As ValvivioAuthorize, but every refusal (signed in or not) goes to the no-permission page.
''' </summary>
Public Class GeneralAccessDeniedAuthorizeAttribute
    Inherits ValvivioAuthorizeAttribute

    Protected Overrides Sub HandleUnauthorizedRequest(filterContext As AuthorizationContext)
        filterContext.Result = NoPermissionResult()
    End Sub
End Class

''' <summary>
''' As ValvivioAuthorize, but every refusal (signed in or not) goes to the sign-in page.
''' </summary>
Public Class AccessDeniedToLoginAuthorizeAttribute
    Inherits ValvivioAuthorizeAttribute

    Protected Overrides Sub HandleUnauthorizedRequest(filterContext As AuthorizationContext)
        filterContext.Result = LogOnResult(filterContext.HttpContext)
    End Sub
End Class

''' <summary>
''' Logs an unhandled exception of an action through ErrorManagement, then handles it as
''' HandleErrorAttribute does.
''' </summary>
Public Class ErrorHandlerLoggingAttribute
    Inherits HandleErrorAttribute

    Public Overrides Sub OnException(filterContext As ExceptionContext)
        If Not filterContext.ExceptionHandled Then ErrorManagement.LogError(filterContext.Exception.ToString())
        MyBase.OnException(filterContext)
    End Sub
End Class
