' Wraps ASP.NET forms authentication behind IFormsAuthenticationService: signing in issues the
' authentication ticket cookie for a user name, and signing out removes it.
Imports System.Web.Security

Public Class FormsAuthenticationService
	Implements IFormsAuthenticationService

	Public Sub SignIn(ByVal userName As String, ByVal createPersistentCookie As Boolean) Implements IFormsAuthenticationService.SignIn

		' Checked before the cookie is set, so a null or empty name issues no ticket.
		If String.IsNullOrEmpty(userName) Then Throw New ArgumentException("Value cannot be null or empty.", "userName")

		FormsAuthentication.SetAuthCookie(userName, createPersistentCookie)

	End Sub

	Public Sub SignOut() Implements IFormsAuthenticationService.SignOut
		FormsAuthentication.SignOut()
	End Sub
End Class
