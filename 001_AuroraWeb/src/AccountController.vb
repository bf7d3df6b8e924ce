Imports Valvivio.Data.DataController
Imports System.Drawing.Printing
Imports System.Web, System
Imports AuroraWeb.HtmlHelpers
Imports System.Web.Mvc
Imports Valvivio
Imports Valvivio.Enums

''' <summary>
''' Handles sign-in, sign-out and per-user settings. A signed-in user's ValvivioPrincipal is kept in
''' the application cache under a key built from its ID and the client address, and several actions
''' work on the principal found in Thread.CurrentPrincipal.
''' </summary>
<ErrorHandlerLogging>
Public Class AccountController
    Inherits System.Web.Mvc.Controller

    Private formsServiceValue As IFormsAuthenticationService
    ''' <summary>
    ''' This callback is attached to the cached principal when it is inserted at sign-in. It is
    ''' rebuilt on each successful login and points at RemovedCallback on this controller instance.
    ''' </summary>
    Private onCacheRemove As System.Web.Caching.CacheItemRemovedCallback

    ''' <summary>
    ''' Runs when a cached principal leaves the cache, either because its 20-minute sliding expiry
    ''' lapses or because LogOff removes it. It makes that principal current on the calling thread
    ''' so the photo cleanup for its ID runs under it, and then disposes it. Values of any other
    ''' type are ignored.
    ''' </summary>
    Public Sub RemovedCallback(k As String, v As Object, r As System.Web.Caching.CacheItemRemovedReason)
        If TypeOf (v) Is ValvivioPrincipal Then
            System.Threading.Thread.CurrentPrincipal = DirectCast(v, Valvivio.ValvivioPrincipal)
            Utils.CleanUpPersonPhotos(DirectCast(v, ValvivioPrincipal).ID.ToString, Utils.GUIDRegex)
            DirectCast(v, Valvivio.ValvivioPrincipal).Dispose()
        End If
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Set this before Initialize runs to use a different authentication service. Otherwise
    ''' Initialize creates a FormsAuthenticationService, which LogOff uses for SignOut.
    ''' </summary>
    Public Property FormsService() As IFormsAuthenticationService
        Get
            Return formsServiceValue
        End Get
        Set(ByVal value As IFormsAuthenticationService)
            formsServiceValue = value
        End Set
    End Property

#End Region

#Region "Methods"

    Protected Overrides Sub Initialize(ByVal requestContext As System.Web.Routing.RequestContext)
        ' Fills in the default service only when none was supplied, and does so before base
        ' initialization.
        If FormsService Is Nothing Then FormsService = New FormsAuthenticationService()
        MyBase.Initialize(requestContext)
    End Sub

    ''' <summary>
    ''' A signed-in user is redirected to returnUrl, or to the referring page's path and query when
    ''' returnUrl is empty, and goes Home when neither exists or the target is not local. Anyone
    ''' else is sent to LogOn with returnUrl exactly as given, because the referrer is only looked
    ''' up for signed-in users.
    ''' </summary>
    Public Shadows Function Index(Optional ByVal returnUrl As String = "") As ActionResult
        Dim returnedPath As String = returnUrl
        If TypeOf (User) Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then

            If String.IsNullOrEmpty(returnUrl) Then
                If HttpContext.Request.UrlReferrer IsNot Nothing Then returnedPath = HttpContext.Request.UrlReferrer.PathAndQuery
            End If

            ' IsLocalUrl rejects absolute URLs to other hosts, so a referrer from another site
            ' sends the user Home instead.
            If String.IsNullOrEmpty(returnedPath) OrElse Not Url.IsLocalUrl(returnedPath) Then
                Return RedirectToAction("Index", "Home")
            Else
                Return Redirect(returnedPath)
            End If
        Else
            Return RedirectToAction("LogOn", "Account", New With {.returnUrl = returnedPath})
        End If
    End Function

    ''' <summary>
    ''' Always forwards to the LogOn form with returnUrl, or with the referrer's path and query when
    ''' returnUrl is empty, so the user can come back to the page they started from.
    ''' </summary>
    Public Function LogIn(Optional ByVal returnUrl As String = "") As ActionResult
        Dim returnedPath As String = returnUrl
        If String.IsNullOrEmpty(returnUrl) Then
            If HttpContext.Request.UrlReferrer IsNot Nothing Then returnedPath = HttpContext.Request.UrlReferrer.PathAndQuery
        End If
        Return RedirectToAction("LogOn", "Account", New With {.returnUrl = returnedPath})
    End Function

    ''' <summary>
    ''' A signed-in user is redirected exactly as in Index; anyone else gets an empty sign-in form.
    ''' </summary>
    Public Shadows Function LogOn(Optional ByVal returnUrl As String = "") As ActionResult
        If TypeOf (User) Is ValvivioPrincipal AndAlso User.Identity.IsAuthenticated Then
            Dim returnedPath As String = returnUrl
            If String.IsNullOrEmpty(returnUrl) Then
                If HttpContext.Request.UrlReferrer IsNot Nothing Then returnedPath = HttpContext.Request.UrlReferrer.PathAndQuery
            End If

            If String.IsNullOrEmpty(returnedPath) OrElse Not Url.IsLocalUrl(returnedPath) Then
                Return RedirectToAction("Index", "Home")
            Else
                Return Redirect(returnedPath)
            End If
        Else
            Return View(New LogOnModel())
        End If
    End Function

    ''' <summary>
    ''' Checks the credentials and handles a required password change. On success it issues the
    ''' forms cookie, caches the principal and redirects; every handled failure adds a model error
    ''' and redisplays the form with the posted model.
    ''' </summary>
    <HttpPost()> _
    Public Shadows Function LogOn(ByVal model As LogOnModel, ByVal returnUrl As String) As ActionResult
        ' The raw address text goes into the ticket name and the cache key, while the parsed
        ' IPAddress is passed to Login and to the password change. ip stays Nothing if the text
        ' does not parse.
        Dim ipString As String = Me.Request.UserHostAddress
        Dim ip As System.Net.IPAddress = Nothing
        System.Net.IPAddress.TryParse(Request.UserHostAddress, ip)


        ' Adding this error makes ModelState invalid, so without a web client license no login is
        ' attempted.
        If Not Valvivio.SoftwareRegistration.IsLicensedFor(Valvivio.Enums.LicenseType.kWebClient, True) Then
            ModelState.AddModelError("", AuroraWebExtensions.RetrieveResource("NoWebLicense"))
        End If

        If ModelState.IsValid Then
            Try
                Dim returnPrincipal As System.Security.Principal.IPrincipal = Valvivio.ValvivioPrincipal.Login(model.UserName, model.Password, ip)
                ' Only a ValvivioPrincipal holding the IsWebEnabled role continues here; a null
                ' result or any other principal type goes to the else branch below.
                If returnPrincipal IsNot Nothing AndAlso TypeOf (returnPrincipal) Is ValvivioPrincipal AndAlso returnPrincipal.IsInRole("IsWebEnabled") Then
                    DirectCast(returnPrincipal, ValvivioPrincipal).Refresh(False)

                    ' Entered when the login did not authenticate or the identity demands a
                    ' password reset. If both new-password fields are empty, one form error is
                    ' added; if they differ, both fields are marked; otherwise the password is
                    ' changed using the old and new values.
                    If Not returnPrincipal.Identity.IsAuthenticated OrElse (TypeOf (returnPrincipal.Identity) Is ValvivioIdentity AndAlso DirectCast(returnPrincipal.Identity, ValvivioIdentity).RequiresPasswordReset) Then
                        If String.IsNullOrEmpty(model.NewPassword) AndAlso String.IsNullOrEmpty(model.NewPasswordVerification) Then
                            ModelState.AddModelError("", AuroraWebExtensions.RetrieveResource("NewPasswordRequired"))
                        Else
                            If String.Compare(model.NewPassword, model.NewPasswordVerification) <> 0 Then
                                ModelState.AddModelError("NewPassword", AuroraWebExtensions.RetrieveResource("PasswordDoesNotMatch"))
                                ModelState.AddModelError("NewPasswordVerification", AuroraWebExtensions.RetrieveResource("PasswordDoesNotMatch"))
                            Else
                                Try
                                    ValvivioPrincipal.ChangeLoggedInUserPassword(model.UserName, model.Password, model.NewPassword, ip)
                                Catch ex As ComponentModel.DataAnnotations.ValidationException
                                    ModelState.AddModelError("", ex.Message)
                                Catch ex As FailedLoginAttemptsExceededException
                                    ModelState.AddModelError("", ex.Message)
                                End Try
                            End If
                        End If
                        ' If the principal is still not authenticated after this block, the check
                        ' below fails and the method falls through to redisplay the form.
                        HttpContext.User = returnPrincipal
                    End If
                    ' Sign-in completes only for an authenticated, web-enabled principal; both
                    ' conditions are checked again after the refresh and any password change
                    ' above.
                    If returnPrincipal.Identity.IsAuthenticated AndAlso returnPrincipal.IsInRole("IsWebEnabled") Then
                        onCacheRemove = New System.Web.Caching.CacheItemRemovedCallback(AddressOf RemovedCallback)

                        HttpContext.User = returnPrincipal
                        System.Threading.Thread.CurrentPrincipal = returnPrincipal
                        DirectCast(returnPrincipal, ValvivioPrincipal).Refresh(False)

                        Dim serializeModel As New CustomPrincipalSerializeModel() With {
                            .UserName = model.UserName,
                            .ID = DirectCast(returnPrincipal, ValvivioPrincipal).ID
                        }
                        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
                        Dim userData As String = serializer.Serialize(serializeModel)
                        ' The ticket name is the user name joined directly to the client address
                        ' text. The ticket lasts 20 minutes, is not persistent, and carries the
                        ' user name and principal ID as JSON user data.
                        Dim authTicket As New System.Web.Security.FormsAuthenticationTicket(1, model.UserName & ipString, DateTime.Now, DateTime.Now.AddMinutes(20), False, userData)
                        Dim encTicket As String = System.Web.Security.FormsAuthentication.Encrypt(authTicket)
                        Dim cookie As New System.Web.HttpCookie(System.Web.Security.FormsAuthentication.FormsCookieName, encTicket)
                        ' The path text carries a SameSite=Strict attribute after "/", because the
                        ' path is written into the Set-Cookie header as given.
                        cookie.Path = "/; SameSite=Strict"
                        Response.Cookies.Add(cookie)
                        ' The key is the upper-cased ID text followed by the address, the same
                        ' pair LogOff uses for removal. An existing entry for that pair is left in
                        ' place, so a second login from the same address keeps the first principal
                        ' cached. A new entry expires 20 minutes after its last access and then
                        ' triggers RemovedCallback.
                        If HttpContext.Cache.Item(DirectCast(returnPrincipal, ValvivioPrincipal).ID.ToString.ToUpper & ipString) Is Nothing Then HttpContext.Cache.Insert(DirectCast(returnPrincipal, ValvivioPrincipal).ID.ToString.ToUpper & ipString, returnPrincipal, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, System.TimeSpan.FromMinutes(20), System.Web.Caching.CacheItemPriority.High, onCacheRemove)

                        ' The culture cookie is set to the user's preferred culture name,
                        ' overwriting any value chosen earlier through SwitchLanguage.
                        Dim cultureCookie As System.Web.HttpCookie = Request.Cookies("culture")
                        If cultureCookie Is Nothing Then
                            cultureCookie = New HttpCookie("culture", DirectCast(returnPrincipal, ValvivioPrincipal).Preferences.PreferredCulture.Name) With {
                                .HttpOnly = True
                            }
                            Response.AppendCookie(cultureCookie)
                        Else
                            cultureCookie.Value = DirectCast(returnPrincipal, ValvivioPrincipal).Preferences.PreferredCulture.Name
                            cultureCookie.Path = "/; SameSite=Strict"
                            Response.Cookies.Set(cultureCookie)
                        End If

                        ' LastRefreshStatic holds the time after which shared data counts as
                        ' stale, 20 minutes past the last refresh. When it is missing or has
                        ' passed, it is moved forward first, and then each working site's elevator
                        ' banks, holidays, panels and groups are reloaded, along with person
                        ' types, optional fields and card formats. Logins within that window skip
                        ' the reload.
                        If HttpContext.Cache("LastRefreshStatic") Is Nothing OrElse DirectCast(HttpContext.Cache("LastRefreshStatic"), Date) < Now Then
                            HttpContext.Cache.Insert("LastRefreshStatic", Now.AddMinutes(20))
                            For Each add As Site In DirectCast(returnPrincipal, ValvivioPrincipal).Sites
                                add.RefreshElevatorBanks()
                                add.RefreshHolidays()
                                add.RefreshPanels()
                                add.Groups.Refresh(False)
                            Next
                            ApplicationSettings.PersonTypes.Refresh(False)
                            DirectCast(returnPrincipal, ValvivioPrincipal).RefreshOptionalFields()
                            ApplicationSettings.CardFormats.Refresh(False)
                        End If

                        ' Only a non-empty local returnUrl is followed; the referrer is not used
                        ' on this path.
                        If Not String.IsNullOrEmpty(returnUrl) AndAlso Url.IsLocalUrl(returnUrl) Then
                            Return Redirect(returnUrl)
                        Else
                            Return RedirectToAction("Index", "Home")
                        End If
                    End If
                Else
                    ' A valid principal without web access is disposed here because it will not be
                    ' cached. A null result or any other type is reported as wrong credentials.
                    If TypeOf (returnPrincipal) Is ValvivioPrincipal AndAlso Not returnPrincipal.IsInRole("IsWebEnabled") Then
                        ModelState.AddModelError("", AuroraWebExtensions.RetrieveResource("NoWebClient"))
                        DirectCast(returnPrincipal, ValvivioPrincipal).Dispose()
                    Else
                        ModelState.AddModelError("", AuroraWebExtensions.RetrieveResource("UserNameOrPasswordIncorrect"))
                    End If
                End If
            Catch ex As FailedLoginAttemptsExceededException
                ' Only these four exception types become form errors; any other exception
                ' propagates out of the action.
                ModelState.AddModelError("", ex.Message)
            Catch ex As NoLicensesAvailableException
                ModelState.AddModelError("", AuroraWebExtensions.RetrieveResource("NoAvailableClientLicenses"))
            Catch ex As ValvivioClientOutOfDateException
                ModelState.AddModelError("", AuroraWebExtensions.RetrieveResource("WebClientOutOfDate"))
            Catch ex As ValvivioDatabaseVersionException
                ModelState.AddModelError("", AuroraWebExtensions.RetrieveResource("DatabaseVersionIncorrect"))
            End Try
        End If

        Return View(model)
    End Function

    ''' <summary>
    ''' Toggles the session's MobileView flag. On the first call it starts from the opposite of
    ''' device detection, so a browser detected as mobile gets False (desktop view) and any other
    ''' browser gets True. Only a local returnUrl is followed; anything else goes Home.
    ''' </summary>
    Public Function SwitchView(ByVal returnUrl As String) As ActionResult
        If Session("MobileView") IsNot Nothing Then
            Session("MobileView") = Not Session("MobileView")
        Else
            Session("MobileView") = Not Request.Browser.IsMobileDevice
        End If
        If Not Url.IsLocalUrl(returnUrl) Then Return RedirectToAction("Index", "Home")
        Return Redirect(returnUrl)
    End Function

    ''' <summary>
    ''' Maps culture to fr, es or pt, and maps anything else, including null, to en. It then stores
    ''' the culture name in the culture cookie, creating that cookie as HttpOnly if it is absent.
    ''' For example, "de" gives a cookie value of "en".
    ''' </summary>
    Public Function SwitchLanguage(ByVal culture As String, ByVal returnUrl As String) As ActionResult
        Dim cultureInfo As System.Globalization.CultureInfo = Nothing
        Select Case culture
            Case "fr"
                cultureInfo = Globalization.CultureInfo.GetCultureInfo(String.Format("{0}", "fr"))
            Case "es"
                cultureInfo = Globalization.CultureInfo.GetCultureInfo(String.Format("{0}", "es"))
            Case "pt"
                cultureInfo = Globalization.CultureInfo.GetCultureInfo(String.Format("{0}", "pt"))
            Case Else
                cultureInfo = Globalization.CultureInfo.GetCultureInfo(String.Format("{0}", "en"))
        End Select
        Dim cultureCookie As System.Web.HttpCookie = Request.Cookies("culture")
        If cultureCookie Is Nothing Then
            cultureCookie = New HttpCookie("culture", cultureInfo.Name) With {
                .HttpOnly = True
            }
            Response.AppendCookie(cultureCookie)
        Else
            cultureCookie.Value = cultureInfo.Name
            Response.Cookies.Set(cultureCookie)
        End If
        If Not Url.IsLocalUrl(returnUrl) Then Return RedirectToAction("Index", "Home")
        Return Redirect(returnUrl)
    End Function

    ''' <summary>
    ''' Signs out of forms authentication, removes the cached principal (which triggers
    ''' RemovedCallback) and clears the session. The key is rebuilt from the ID and the current
    ''' address, so a request from a different address than the login leaves the entry to expire on
    ''' its own.
    ''' </summary>
    Public Function LogOff() As ActionResult
        FormsService.SignOut()

        If TypeOf (User) Is ValvivioPrincipal Then
            HttpContext.Cache.Remove(DirectCast(User, ValvivioPrincipal).ID.ToString.ToUpper & Request.UserHostAddress.ToString)
        End If
        Session.Clear()
        Return RedirectToAction("Index", "Home")
    End Function

    ''' <summary>
    ''' Reloads the current principal's preferences and shows them in a fresh model, clearing
    ''' ModelState so the view renders from that model. If the thread principal is not a
    ''' ValvivioPrincipal, the user is redirected to LogOn.
    ''' </summary>
    <HttpGet()> _
    <ValvivioAuthorize(Roles:="IsWebEnabled")> _
    Public Function UserPreferences(ByVal returnUrl As String) As ActionResult
        If User.Identity.IsAuthenticated AndAlso TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.Refresh()
            Dim preferencesModel As New UserPreferencesViewModel() With {
                .ReturnURL = returnUrl
            }
            ModelState.Clear()

            Return View(preferencesModel)
        Else
            Return RedirectToAction("LogOn", "Account", New With {.returnUrl = returnUrl})
        End If
    End Function

    ''' <summary>
    ''' Binds the posted form into the view model and, separately, into its nested search criteria
    ''' model. A valid post that is not RefreshOnly applies and saves the preferences and shows any
    ''' exception text as a form error. A RefreshOnly post discards the posted values and reloads
    ''' from storage, and an invalid post just redisplays.
    ''' </summary>
    <HttpPost()> _
    <ValvivioAuthorize(Roles:="IsWebEnabled")> _
    Public Function UserPreferences(ByVal collection As FormCollection) As ActionResult
        If User.Identity.IsAuthenticated AndAlso TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            Dim preferencesModel As New UserPreferencesViewModel()
            TryUpdateModel(preferencesModel)
            TryUpdateModel(preferencesModel.DefaultPersonSerachCritieraVM)

            If ModelState.IsValid AndAlso Not preferencesModel.RefreshOnly Then
                Try
                    preferencesModel.ApplyProperties()
                    CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.SavePreferences()
                Catch ex As Exception
                    ModelState.AddModelError("", ex.ToString)
                End Try
            ElseIf preferencesModel.RefreshOnly Then
                ModelState.Clear()
                CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.Refresh()
                preferencesModel.ResetFromUser()
            End If

            ' Runs on every path and discards unsaved changes on the principal's preferences, for
            ' example values applied before a failed save.
            CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.RejectChanges()

            Return View(preferencesModel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    ''' <summary>
    ''' Leaves the preferences page for a local returnUrl, and otherwise goes Home.
    ''' </summary>
    <HttpGet()> _
    <ValvivioAuthorize(Roles:="IsWebEnabled")> _
    Public Function ExitUserPreferences(ByVal returnUrl As String) As ActionResult
        If Url.IsLocalUrl(returnUrl) Then
            Return Redirect(returnUrl)
        Else
            Return RedirectToAction("Index", "Home")
        End If
    End Function

    ''' <summary>
    ''' Replaces the principal's working sites with the enrolled sites whose IDs were sent. IDs that
    ''' match no enrolled site are ignored, and a missing or empty list leaves no working sites; for
    ''' example, one enrolled ID plus one unknown ID gives one working site.
    ''' </summary>
    <HttpGet()> _
    <ValvivioAuthorize(Roles:="IsWebEnabled")> _
    Public Function ChangeWorkingSites(ByVal returnUrl As String, ByVal workingSiteIDs As Guid()) As ActionResult
        If User.Identity.IsAuthenticated AndAlso TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            Dim userPrincipal As ValvivioPrincipal = System.Threading.Thread.CurrentPrincipal
            If workingSiteIDs Is Nothing OrElse workingSiteIDs.Count() = 0 Then
                userPrincipal.Sites.Reset(New List(Of Site))
            Else
                Dim userSitesTestList As List(Of Site) = (From s As Site In userPrincipal.EnrolledSites Where workingSiteIDs.Contains(s.ID) Select s).ToList()
                userPrincipal.Sites.Reset(userSitesTestList)
            End If
            If Not Url.IsLocalUrl(returnUrl) Then Return RedirectToAction("Index", "Home")
            Return Redirect(returnUrl)
        Else
            Return RedirectToAction("LogOn", "Account", New With {.returnUrl = returnUrl})
        End If
    End Function

    ''' <summary>
    ''' Accepts only the two known theme names, matched without regard to case and set in their
    ''' canonical form, so "defaultcoloursdictionary" becomes "DefaultColoursDictionary". A null or
    ''' any other value leaves the theme unchanged.
    ''' </summary>
    <HttpGet()> _
    <ValvivioAuthorize(Roles:="IsWebEnabled")> _
    Public Function ChangeTheme(ByVal returnUrl As String, ByVal themeName As String) As ActionResult
        If User.Identity.IsAuthenticated AndAlso TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            Dim userPrincipal As ValvivioPrincipal = System.Threading.Thread.CurrentPrincipal
            If themeName Is Nothing Then themeName = ""
            If themeName.ToLower = "LightBlueColoursDictionary".ToLower Then themeName = "LightBlueColoursDictionary"
            If themeName.ToLower = "DefaultColoursDictionary".ToLower Then themeName = "DefaultColoursDictionary"
            If themeName = "LightBlueColoursDictionary" OrElse themeName = "DefaultColoursDictionary" Then userPrincipal.Preferences.Theme = themeName
            If Not Url.IsLocalUrl(returnUrl) Then Return RedirectToAction("Index", "Home")
            Return Redirect(returnUrl)
        Else
            Return RedirectToAction("LogOn", "Account", New With {.returnUrl = returnUrl})
        End If
    End Function

#End Region
End Class
