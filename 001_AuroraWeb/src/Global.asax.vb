' Sets up the MVC application once at start and then handles several request-pipeline events.
' Application_Start registers filters, routes and custom model binders, records application
' settings and the temp image folder, and caches the custom logo. On each request, BeginRequest
' probes the database and EndRequest reads that result to replace non-asset responses with the
' Home error page. AcquireRequestState picks the thread culture from a cookie or the browser
' languages, and PostAuthenticateRequest swaps in a principal cached under the user ID plus client
' address. Unhandled errors are rendered by HomeController, and AJAX redirects are rewritten as
' 200 responses carrying custom headers.
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Web, System
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Web.Routing
Imports System.Web.Script.Serialization
Imports System.Web.Security
Imports AuroraWeb.HtmlHelpers
Imports Valvivio

Public Class MvcApplication
    Inherits System.Web.HttpApplication

    Public Shared Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
        filters.Add(New HandleErrorAttribute())
    End Sub

    Public Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
        Dim controllerName As String
        Dim actionName As String

        ' Keeps .axd handler requests such as WebResource.axd out of MVC routing so their own
        ' handlers serve them.
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

        ' Anything under Help/ is left to be served outside MVC.
        routes.IgnoreRoute("Help/{*pathInfo}")

        ' MapRoute takes the following parameters, which must be in this order: 
        ' (1) Route name 
        ' (2) URL with parameters 
        ' (3) Default values 
        routes.MapRoute(
                "Default",
                "{controller}/{action}/{id}",
                New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional}
        )

        'This line of code captures 404 errors and redirects the page.
        controllerName = "Home"
        actionName = "Index"
        ' The errorMessage default is computed once here, at registration, so it is a fixed value
        ' rather than one looked up per request.
        routes.MapRoute(
                "Error - 404",
                "NotFound",
                New With {.controller = controllerName, .action = actionName, .errorMessage = RetrieveResource("FeatureNotFound")}
        )

        'This line of code captures 500 errors and redirects the page.
        controllerName = "Error"
        ' Reassigning these variables does not change the 404 route, whose defaults were already
        ' copied into its anonymous object.
        actionName = "ServerError"
        routes.MapRoute(
                "Error - 500",
                "ServerError",
                New With {.controller = controllerName, .action = actionName}
        )

    End Sub

    ''' <summary>
    ''' Runs once per application start; areas are registered before the global routes so that area
    ''' routes are matched first.
    ''' </summary>
    Sub Application_Start()
        AreaRegistration.RegisterAllAreas()

        RegisterGlobalFilters(GlobalFilters.Filters)
        RegisterRoutes(RouteTable.Routes)

        'Register model binder for Person-related Classes
        ModelBinders.Binders.Add(GetType(Credential), New CredentialModelBinder())
        ' Each listed type is bound by its custom binder instead of the default binder.
        ModelBinders.Binders.Add(GetType(Person), New PersonModelBinder())
        ModelBinders.Binders.Add(GetType(PersonWebViewModel), New PersonWebViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(CredentialWebViewModel), New CredentialWebViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(TransactionReportViewModel), New TransactionReportViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(DoorGroupAccessControlViewModel), New DoorGroupAccessControlViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(ElevatorGroupAccessControlViewModel), New ElevatorGroupAccessControlViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(EPlexGroupAccessControlViewModel), New EplexGroupAccessControlViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(VisitViewModel), New VisitViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(TimeZoneSettingsBySiteViewModel), New TimeZoneViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(UserPreferencesViewModel), New UserPreferencesViewModelModelBinder())
        ModelBinders.Binders.Add(GetType(MobileCredentialWebViewModel), New MobileCredentialViewModelModelBinder())

        ' Name and version come from this web application's assembly information.
        ApplicationSettings.ApplicationName = My.Application.Info.ProductName.ToString()
        ApplicationSettings.ApplicationVersion = My.Application.Info.Version.ToString()

        ErrorManagement.WindowsEventLogName = "Aurora Web"

        ' Physical folder that Utils.CleanUpPersonPhotos scans when it removes temp photos.
        TempImagesPath = System.Web.HttpContext.Current.Server.MapPath("~/TempImages")

        'Cache custom logo
        LoadCustomLogo()
    End Sub
    ''' <summary>
    ''' Chooses the culture. With no culture cookie, the first browser language decides by prefix,
    ''' so "pt-BR" gives "pt" and "de-DE" falls back to "en", and the choice is stored in a cookie
    ''' so later requests skip detection. With a cookie, any value other than fr, es or pt yields
    ''' English.
    ''' </summary>
    Private Sub MvcApplication_AcquireRequestState(sender As Object, e As EventArgs) Handles Me.AcquireRequestState
        Dim cultureCookie = System.Web.HttpContext.Current.Request.Cookies("culture")
        Dim cultureInfo As Globalization.CultureInfo = Nothing
        If cultureCookie Is Nothing Then
            Dim browserLanguage = "en"
            Dim currentRequestLanguage As String
            ' UserLanguages is Nothing when the request carries no Accept-Language header.
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Count > 0 Then
                currentRequestLanguage = Request.UserLanguages(0)
            Else
                currentRequestLanguage = "en"
            End If

            If currentRequestLanguage.StartsWith("fr", StringComparison.CurrentCultureIgnoreCase) Then
                browserLanguage = "fr"

            ElseIf currentRequestLanguage.StartsWith("es", StringComparison.CurrentCultureIgnoreCase) Then
                browserLanguage = "es"

            ElseIf currentRequestLanguage.StartsWith("pt", StringComparison.CurrentCultureIgnoreCase) Then
                browserLanguage = "pt"
            End If

            ' HttpOnly hides the cookie from page script; no expiry is set, so it lasts for the
            ' browser session.
            cultureCookie = New HttpCookie("culture", browserLanguage) With {
                                                                             .HttpOnly = True
                                                                            }

            Response.AppendCookie(cultureCookie)
            cultureInfo = Globalization.CultureInfo.GetCultureInfo($"{browserLanguage}")
        Else
            ' Mapping the cookie onto a fixed set means arbitrary cookie text never reaches
            ' GetCultureInfo, which throws for unknown culture names.
            Select Case cultureCookie.Value
                Case "fr" : cultureInfo = Globalization.CultureInfo.GetCultureInfo($"{"fr"}")
                Case "es" : cultureInfo = Globalization.CultureInfo.GetCultureInfo($"{"es"}")
                Case "pt" : cultureInfo = Globalization.CultureInfo.GetCultureInfo($"{"pt"}")
                Case Else : cultureInfo = Globalization.CultureInfo.GetCultureInfo($"{"en"}")
            End Select
        End If

        Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo
        ' The UI culture may stay neutral for resource lookup, but CurrentCulture needs a specific
        ' culture for formatting, so "fr" becomes "fr-FR" here.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(cultureInfo.Name)
    End Sub

    'Verify that the database has a valid connection.
    Private Sub MvcApplication_BeginRequest(sender As Object, e As EventArgs) Handles Me.BeginRequest
        ' Runs for every request, including static files; EndRequest later reads the outcome
        ' through CanConnect.
        DAL.DbExtensions.DatabaseState.CheckConnection()
    End Sub

    Private Sub MvcApplication_EndRequest(sender As Object, e As EventArgs) Handles Me.EndRequest
        ' The exemption is a case-sensitive substring test on the full URL, so any URL containing
        ' Images, Scripts or Content, even in its query string, keeps its normal response while
        ' the database is down.
        If (DAL.DbExtensions.DatabaseState.CanConnect = False) And
            Not (Request.Url.ToString().Contains("Images") Or Request.Url.ToString().Contains("Scripts") Or Request.Url.ToString().Contains("Content")) Then

            Dim actionName = "ErrorOccurred"

            Dim routeData = New RouteData()
            routeData.Values.Add("controller", "Home")
            routeData.Values.Add("action", actionName)
            ' The ErrorOccurred action receives displayMain False through route data.
            routeData.Values.Add("displayMain", False)

            If Not Response Is Nothing Then
                ' Clearing discards the buffered output so only the error page is sent.
                Response.Clear()

                Dim httpContext = New HttpContextWrapper(Context)
                Dim requestContext = New RequestContext(httpContext, routeData)
                ' The controller is run directly with hand-built route data, bypassing the route
                ' table.
                Dim controller As IController = New HomeController()

                controller.Execute(requestContext)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An HttpException with code 403 maps to NoPermission and 404 maps to NotFound. Every other
    ''' code and every non-HTTP exception falls to ErrorOccurred, and only that case is logged.
    ''' </summary>
    Private Sub MvcApplication_Error(sender As Object, e As EventArgs) Handles Me.[Error]
        Dim exception = Server.GetLastError()
        Dim httpException = TryCast(exception, HttpException)

        Dim actionName = "ErrorOccurred"
        Dim routeData = New RouteData()

        If Not httpException Is Nothing Then
            Select Case httpException.GetHttpCode()
                Case 403
                    actionName = "NoPermission"
                Case 404
                    actionName = "NotFound"
            End Select
        End If

        routeData.Values.Add("controller", "Home")
        routeData.Values.Add("action", actionName)
        ' Holds Nothing when the error was not an HttpException.
        routeData.Values.Add("exception", httpException)

        'log errors when appropriate
        If Not exception Is Nothing AndAlso actionName = "ErrorOccurred" Then ErrorManagement.LogError(exception.ToString())

        ' Clearing the error stops ASP.NET's own error handling so the page rendered below is the
        ' one sent.
        Server.ClearError()

        If Not Response Is Nothing Then
            Response.Clear()

            Dim httpContext = New HttpContextWrapper(Context)
            Dim requestContext = New RequestContext(httpContext, routeData)
            Dim controller As IController = New HomeController()

            controller.Execute(requestContext)
        End If
    End Sub

    ''' <summary>
    ''' The forms ticket's UserData holds JSON for CustomPrincipalSerializeModel. Its upper-cased ID
    ''' joined with the client address forms the cache key, so the same user from another address
    ''' misses the cache and keeps the principal set by forms authentication.
    ''' </summary>
    Private Sub MvcApplication_PostAuthenticateRequest(sender As Object, e As EventArgs) Handles Me.PostAuthenticateRequest
        Dim authCookie = Request.Cookies(FormsAuthentication.FormsCookieName)

        If Not authCookie Is Nothing Then
            Dim ticket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(authCookie.Value)
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
            Dim serializedCustomPrincipal = serializer.Deserialize(Of CustomPrincipalSerializeModel)(ticket.UserData)

            If Not serializedCustomPrincipal Is Nothing Then
                ' Kept so it can be restored if the cached connection is rejected below.
                Dim logonPrincipal = Threading.Thread.CurrentPrincipal
                Dim cacheKey = serializedCustomPrincipal.ID.ToString().ToUpper() & Request.UserHostAddress.ToString()
                Dim principal As ValvivioPrincipal = System.Web.HttpContext.Current.Cache(cacheKey)

                If Not principal Is Nothing AndAlso TypeOf principal Is ValvivioPrincipal Then
                    System.Web.HttpContext.Current.User = principal
                    Threading.Thread.CurrentPrincipal = principal

                    ' UpdateConnection is called only once LastSeen is more than 30 seconds old:
                    ' 45 seconds triggers it, 10 seconds does not. If it returns False, the cache
                    ' entry is removed and the original principal is restored.
                    If (Now - principal.SoftwareConnection.LastSeen).TotalSeconds > 30 AndAlso Not principal.SoftwareConnection.UpdateConnection() Then
                        'The user has logged-in on another machine OR their allowed number of web connections have expired
                        System.Web.HttpContext.Current.Cache.Remove(cacheKey)
                        System.Web.HttpContext.Current.User = logonPrincipal
                        Threading.Thread.CurrentPrincipal = logonPrincipal
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub MvcApplication_PreSendRequestHeaders(sender As Object, e As EventArgs) Handles Me.PreSendRequestHeaders
        ' IsAjaxRequest is an extension on HttpRequestBase, hence the wrapper around the raw
        ' context.
        Dim contextWrapper = New HttpContextWrapper(Context)

        ' Browser XHR follows redirects silently, so an AJAX 302 becomes a 200 with the target in
        ' NEW_LOCATION for client script to act on.
        If Context.Response.StatusCode = 302 And contextWrapper.Request.IsAjaxRequest Then
            Context.Response.StatusCode = 200
            Context.Response.AddHeader("NEW_LOCATION", Context.Response.RedirectLocation)

            ' REQUIRES_AUTH signals that the client lacks an authenticated ValvivioPrincipal or
            ' was sent to a NoPermission page.
            If Not TypeOf User Is ValvivioPrincipal OrElse
               Not User.Identity.IsAuthenticated OrElse
               Context.Response.RedirectLocation.Contains("NoPermission") Then
                Context.Response.AddHeader("REQUIRES_AUTH", "1")
            End If
        End If
    End Sub
End Class
