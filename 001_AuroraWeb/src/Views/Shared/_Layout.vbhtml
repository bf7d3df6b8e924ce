@Code
    Dim signedInPrincipal As Valvivio.ValvivioPrincipal = TryCast(User, Valvivio.ValvivioPrincipal)
    Dim theme As String = "DefaultColoursDictionary"
    If signedInPrincipal IsNot Nothing AndAlso signedInPrincipal.Identity.IsAuthenticated AndAlso Not String.IsNullOrEmpty(signedInPrincipal.Preferences.Theme) Then theme = signedInPrincipal.Preferences.Theme
    Dim isMobile As Boolean = AuroraWebExtensions.IsMobile()
End Code
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1" />
    <title>@ViewData("Title") - Aurora Web</title>
    <link href="@Url.Content("~/Content/Site.css")" rel="stylesheet" type="text/css" />
    <script src="@Url.Content("~/Scripts/aurora.js")" type="text/javascript"></script>
</head>
<body class="@theme@(If(isMobile, " mobile", ""))">
    <div id="header">
        @* While the database is down only Images/Scripts/Content requests get through (Global.asax.vb EndRequest). *@
        <a href="@Url.Action("Index", "Home")"><img id="logo" src="@(If(Valvivio.DAL.DbExtensions.DatabaseState.CanConnect, Url.Action("CustomEnterpriseLogo", "Home"), Url.Content("~/Images/NormalImage.png")))" alt="Aurora Web" /></a>
        <div id="menu">
            @Html.ActionLink("Home", "Index", "Home") |
            @Html.ActionLink("About", "About", "Home") |
            @If signedInPrincipal IsNot Nothing AndAlso signedInPrincipal.Identity.IsAuthenticated Then
                @<span>@User.Identity.Name |
                @Html.ActionLink("Preferences", "UserPreferences", "Account", New With {.returnUrl = Request.RawUrl}, Nothing) |
                @Html.ActionLink("Log off", "LogOff", "Account")</span>
            Else
                @Html.ActionLink("Log on", "LogOn", "Account")
            End If
        </div>
        <div id="options">
            @For Each language As String In {"en", "fr", "es", "pt"}
                @Html.ActionLink(language, "SwitchLanguage", "Account", New With {.culture = language, .returnUrl = Request.RawUrl}, Nothing) @:&nbsp;
            Next
            | @Html.ActionLink(If(isMobile, "Full view", "Mobile view"), "SwitchView", "Account", New With {.returnUrl = Request.RawUrl}, Nothing)
            @If signedInPrincipal IsNot Nothing AndAlso signedInPrincipal.Identity.IsAuthenticated Then
                @:| @Html.ActionLink("Default", "ChangeTheme", "Account", New With {.themeName = "DefaultColoursDictionary", .returnUrl = Request.RawUrl}, Nothing)
                @:| @Html.ActionLink("Light blue", "ChangeTheme", "Account", New With {.themeName = "LightBlueColoursDictionary", .returnUrl = Request.RawUrl}, Nothing)
            End If
        </div>
    </div>
    <div id="main">
        @RenderBody()
    </div>
</body>
</html>
