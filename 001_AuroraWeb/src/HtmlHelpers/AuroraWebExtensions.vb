Imports System.Resources
Imports System.Threading
Imports System.Web

Namespace HtmlHelpers
    ''' <summary>
    ''' Helpers for controllers, view models and views: the site's texts and the mobile view
    ''' switch.
    ''' </summary>
    Public Module AuroraWebExtensions
        ''' <summary>
        ''' The texts of Resources/AuroraResources*.resx, embedded in this assembly.
        ''' </summary>
        Private ReadOnly Resources As New ResourceManager("AuroraWeb.AuroraResources", GetType(AuroraWebExtensions).Assembly)

        ''' <summary>
        ''' The text for a key in the current UI culture; the key itself when there is none.
        ''' </summary>
        Public Function RetrieveResource(key As String) As String
            Return If(Resources.GetString(key, Thread.CurrentThread.CurrentUICulture), key)
        End Function

        ''' <summary>
        ''' Whether the mobile layout is shown: the user's choice (Account/SwitchView) once made,
        ''' otherwise whether the browser is a mobile device.
        ''' </summary>
        Public Function IsMobile() As Boolean
            Dim context As HttpContext = HttpContext.Current
            If context Is Nothing Then Return False
            If context.Session IsNot Nothing AndAlso context.Session("MobileView") IsNot Nothing Then Return CBool(context.Session("MobileView"))
            Return context.Request.Browser.IsMobileDevice
        End Function
    End Module
End Namespace
