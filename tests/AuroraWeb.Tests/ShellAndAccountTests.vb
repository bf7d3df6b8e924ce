Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports Valvivio

' The shell, sign-in and preferences through the hosted site (WebHost), on the SQL Server stand-in (SQLSERVER_PORT, schema loaded).
Public Class ShellAndAccountTests

    ' The menu, About, the passthroughs for scripts, styles and images, and the logo (the default
    ' image as JPEG, or the custom logo stored in the settings once loaded).
    <Fact>
    Public Sub Shell_MenuAboutPassthroughsAndLogo()
        Using site = WebHost.Start()
            site.SignInAs("admin")
            Assert.Contains("<a href=""/Home/People"">People</a>", site.Get("/Home/Index").Text)
            Assert.Contains("<p>Aurora Web</p>", site.Get("/Home/About").Text)

            Dim script = site.Get("/AuroraResources?url=~/Scripts/aurora.js")
            Assert.Equal("text/javascript", script.Header("Content-Type"))
            Assert.Equal(File.ReadAllBytes(Path.Combine(WebHost.WebFolder, "src", "Scripts", "aurora.js")), script.Body)
            Assert.Equal("text/css", site.Get("/AuroraResources?url=~/Content/Site.css").Header("Content-Type"))
            Assert.Equal(File.ReadAllBytes(Path.Combine(WebHost.WebFolder, "src", "Images", "NormalImage.png")), site.Get("/AuroraImages?name=NormalImage.png").Body)

            Dim logo = site.Get("/Home/CustomEnterpriseLogo")
            Assert.Equal("image/jpeg", logo.Header("Content-Type"))
            Assert.Equal({&HFF, &HD8}, logo.Body.Take(2).Select(Function(b) CInt(b)))
            Dim custom As Byte() = {1, 2, 3, 4}
            site.Site.Execute("UPDATE ApplicationSettings SET AuroraCustomLogo = @Logo", "@Logo", custom)
            site.Site.Run(Sub() Utils.LoadCustomLogo())
            Try
                Assert.Equal(custom, site.Get("/Home/CustomEnterpriseLogo").Body)
            Finally
                site.Site.Execute("UPDATE ApplicationSettings SET AuroraCustomLogo = NULL")
                site.Site.Run(Sub() Utils.LoadCustomLogo())
            End Try
        End Using
    End Sub

    ' Each error page sends to the menu with its message, or shows itself when displayMain is
    ' False; an unknown address ends on the menu with the not-found message.
    <Theory>
    <InlineData("/Home/NotFound", "The requested feature was not found.")>
    <InlineData("/Home/NoPermission", "You do not have access to this feature.")>
    <InlineData("/Home/ErrorOccurred", "An error occurred while processing your request.")>
    <InlineData("/No/Such/Page", "The requested feature was not found.")>
    Public Sub ErrorPages_RedirectToMenuWithMessageOrShowThemselves(url As String, message As String)
        Using site = WebHost.Start()
            site.SignInAs("admin")
            Dim answer = site.Get(url)
            Assert.Equal(302, answer.Status)
            Assert.Equal("/?errorMessage=" & message, answer.Location)
            Assert.Contains(message, site.Get(answer.Location).Text)
            If url.StartsWith("/Home/") Then Assert.Contains(message, site.Get(url & "?displayMain=false").Text)
        End Using
    End Sub

    ' The sign-in form; a sign-in answers the licence message (the licence stays in force).
    ' Behind it: a wrong password is refused, a right one stops at the seat check; a user who must
    ' change the password has no session until it is changed; LogOff ends the session.
    <Fact>
    Public Sub SignInAndOut_LicenceRefusesThenForcedPasswordChangeAndLogOff()
        Using site = WebHost.Start()
            site.AddUser("signin", "IsWebEnabled")
            Dim form = site.Get("/Account/LogOn").Text
            Assert.Contains("name=""UserName""", form)
            Assert.Contains("name=""NewPassword""", form)
            Dim answer = site.Post("/Account/LogOn", "UserName", "signin", "Password", "admin")
            Assert.Contains("This system is not licensed for the web client.", answer.Text)
            Dim authCookieName As String = site.Site.Run(Function() System.Web.Security.FormsAuthentication.FormsCookieName)
            Assert.Null(site.Cookie(authCookieName))

            Assert.True(site.Site.Run(Function() ValvivioPrincipal.Login("signin", "wrong", Nothing) Is Nothing))
            Assert.Contains("NoLicensesAvailableException", Assert.ThrowsAny(Of Exception)(Function() site.Site.Run(Function() ValvivioPrincipal.Login("signin", "admin", Nothing))).Message)

            Assert.False(site.SignInAs("signin", "admin", Nothing))
            Assert.StartsWith("/Account/LogOn", site.Get("/Account/UserPreferences").Location)
            Assert.Throws(Of ValidationException)(Function() site.SignInAs("signin", "wrong", "New-password-1"))
            Assert.True(site.SignInAs("signin", "admin", "New-password-1"))
            Assert.Contains("<span>signin |", site.Get("/Home/Index").Text)
            ' A signed-in user sent to LogOn goes straight on to the page asked for.
            Assert.Equal("/Home/About", site.Get("/Account/LogOn?returnUrl=/Home/About").Location)

            Dim authCookie As String = site.Cookie(authCookieName)
            Assert.Equal("/", site.Get("/Account/LogOff").Location)
            Assert.Null(site.Cookie(authCookieName))
            Assert.StartsWith("/Account/LogOn", site.Get("/Home/Index", "Cookie", authCookieName & "=" & authCookie).Location)
        End Using
    End Sub

    ' Preferences saved and reloaded; working sites, theme, language and mobile view switched.
    <Fact>
    Public Sub Preferences_SavedAndReloaded_WorkingSitesThemeLanguageAndView()
        Using site = WebHost.Start()
            Dim north As Guid = Guid.NewGuid(), south As Guid = Guid.NewGuid()
            site.Site.Execute("INSERT INTO Site (ID, Name) VALUES (@North, 'North wing'), (@South, 'South wing')", "@North", north, "@South", south)
            site.AddUser("prefs", "IsWebEnabled")
            site.SignInAs("prefs")
            Assert.Contains("South wing", site.Get("/Account/UserPreferences?returnUrl=/Home/Index").Text)

            site.Post("/Account/UserPreferences", "PreferredLanguage", "pt", "EnrollNewPeopleInAllSites", "true", "AutoEnrollCredToAllPersonsSites", "false",
                      "PreferredSites", north.ToString(), "ReturnURL", "/Home/Index", "SortOn", "Surname", "SortDirection", "DESC")
            Dim reloaded = site.Get("/Account/UserPreferences?returnUrl=/Home/Index").Text
            Assert.Contains("<option value=""pt"" selected>", reloaded)
            Assert.Contains("checked=""checked"" id=""EnrollNewPeopleInAllSites""", reloaded)
            Assert.Contains($"id=""PreferredSites_{north}"" value=""{north}"" checked", reloaded)
            Assert.DoesNotContain($"id=""PreferredSites_{south}"" value=""{south}"" checked", reloaded)

            Assert.Equal("/Account/UserPreferences", site.Get($"/Account/ChangeWorkingSites?returnUrl=/Account/UserPreferences&workingSiteIDs={south}").Location)
            Dim working = site.Get("/Account/UserPreferences").Text
            Assert.Contains($"id=""workingSiteIDs_{south}"" value=""{south}"" checked", working)
            Assert.DoesNotContain($"id=""workingSiteIDs_{north}"" value=""{north}"" checked", working)

            Dim themeLink As String = Text.RegularExpressions.Regex.Match(site.Get("/Home/Index").Text, "href=""([^""]*)"">Light blue</a>").Groups(1).Value
            Assert.Equal("/Home/Index", site.Get(Web.HttpUtility.HtmlDecode(themeLink)).Location)
            Assert.Contains("<body class=""LightBlueColoursDictionary"">", site.Get("/Home/Index").Text)

            Assert.Equal("/Home/About", site.Get("/Account/SwitchLanguage?culture=es&returnUrl=/Home/About").Location)
            Assert.Equal("es", site.Cookie("culture"))
            site.Get("/Account/SwitchLanguage?culture=de&returnUrl=/Home/About")
            Assert.Equal("en", site.Cookie("culture"))

            Assert.Equal("/Home/About", site.Get("/Account/SwitchView?returnUrl=/Home/About").Location)
            Assert.Contains(">Full view</a>", site.Get("/Home/About").Text)
            site.Get("/Account/SwitchView?returnUrl=/Home/About")
            Assert.Contains(">Mobile view</a>", site.Get("/Home/About").Text)
        End Using
    End Sub

    ' The role attributes: ValvivioAuthorize sends a signed-out user to LogOn and a signed-in user
    ' without the role to NoPermission; GeneralAccessDenied always to NoPermission;
    ' AccessDeniedToLogin always to LogOn. Roles Nothing = not signed in.
    <Theory>
    <InlineData("/Home/People", Nothing, "/Account/LogOn?returnUrl=/Home/People")>
    <InlineData("/Home/People", "IsWebEnabled", "/Home/NoPermission")>
    <InlineData("/Home/People", "IsWebEnabled,View-People", "/People")>
    <InlineData("/Home/Index", "View-People", "/Account/LogOn?returnUrl=/Home/Index")>
    <InlineData("/Status/Index", Nothing, "/Home/NoPermission")>
    <InlineData("/Status/Index", "IsWebEnabled,View-People", "/Home/NoPermission")>
    <InlineData("/Account/UserPreferences", "View-People", "/Home/NoPermission")>
    Public Sub RoleAttributes_RedirectAsWritten(url As String, roles As String, location As String)
        Using site = WebHost.Start()
            If roles IsNot Nothing Then
                site.AddUser("roles", roles.Split(","c))
                site.SignInAs("roles")
            End If
            Assert.Equal(location, site.Get(url).Location)
        End Using
    End Sub

    ' Without a culture cookie the first browser language picks fr, es or pt, anything else en,
    ' and the choice is kept in the cookie.
    <Theory>
    <InlineData("fr-CA,en;q=0.8", "fr")>
    <InlineData("pt-BR", "pt")>
    <InlineData("es", "es")>
    <InlineData("de-DE,fr;q=0.5", "en")>
    <InlineData("", "en")>
    Public Sub CultureCookie_FollowsFirstBrowserLanguage(acceptLanguage As String, culture As String)
        Using site = WebHost.Start()
            site.Get("/Home/About", "Accept-Language", acceptLanguage)
            Assert.Equal(culture, site.Cookie("culture"))
        End Using
    End Sub

    ' With the database down every page is the error page (Mono's Response.Clear keeps a redirect's
    ' status, which leads to a page that is the error page too); images, scripts and styles still load.
    <Fact>
    Public Sub DatabaseDown_ShowsErrorPageButServesImages()
        Using site = WebHost.Start(databasePort:="1")
            Assert.Contains("The database cannot be reached.", site.Get("/Home/Index").Text)
            Dim answer = site.Get("/Account/LogOn")
            Assert.Equal(200, answer.Status)
            Assert.Contains("The database cannot be reached.", answer.Text)
            Assert.Equal(File.ReadAllBytes(Path.Combine(WebHost.WebFolder, "src", "Images", "NormalImage.png")), site.Get("/Images/NormalImage.png").Body)
        End Using
    End Sub
End Class
