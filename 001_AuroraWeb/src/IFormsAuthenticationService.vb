' Contract for signing a user in, optionally with a persistent cookie, and for signing out.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Security
Imports Aurora.Common


Public Interface IFormsAuthenticationService
    Sub SignIn(ByVal userName As String, ByVal createPersistentCookie As Boolean)
    Sub SignOut()
End Interface
