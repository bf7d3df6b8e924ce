@Code
    ViewData("Title") = "About"
End Code
<h2>About</h2>
<p>@Valvivio.ApplicationSettings.ApplicationName</p>
<p>Version @Valvivio.ApplicationSettings.ApplicationVersion</p>
