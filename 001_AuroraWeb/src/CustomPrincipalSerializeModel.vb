' Defines two data classes. The first is a log-on form model whose properties carry
' DataAnnotations rules, display names and resource-based error messages for MVC validation and
' labels. The second is a serializable pair of a user name and a Guid ID. The form model keeps
' each value in a private backing field, and a class-level attribute receives the names of the two
' new-password properties together with a mismatch message.
#Region " Imports "

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

#End Region

''' <summary>
''' Names the two properties to compare and takes its message from the PasswordDoesNotMatch entry of
''' the DataValidation resources.
''' </summary>
<PropertiesMustMatch("NewPassword", "NewPasswordVerification",
	ErrorMessageResourceName:="PasswordDoesNotMatch",
	ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
Public Class LogOnModel
	Private _userName As String
	Private _password As String
	Private _newPassword As String
	Private _newPasswordVerification As String
	Private _rememberMe As Boolean
	''' <summary>
	''' By default, Required rejects null, empty and whitespace-only text, so a blank user name
	''' fails validation.
	''' </summary>
	<Required(ErrorMessageResourceName:="RequiredUserName",
		ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), DisplayName("User Name")>
	Public Property UserName() As String
		Get
			Return _userName
		End Get
		Set(ByVal value As String)
			_userName = value
		End Set
	End Property

	<Required(ErrorMessageResourceName:="PasswordRequired",
		ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
	DataType(DataType.Password), DisplayName("Password")>
	Public Property Password() As String
		Get
			Return _password
		End Get
		Set(ByVal value As String)
			_password = value
		End Set
	End Property

	''' <summary>
	''' Unlike Password this is not Required, so it may be left blank; only values longer than 225
	''' characters fail.
	''' </summary>
	<MaxLength(225, ErrorMessageResourceName:="LengthUserPassword",
		ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
	DataType(DataType.Password), DisplayName("New Password")>
	Public Property NewPassword() As String
		Get
			Return _newPassword
		End Get
		Set(ByVal value As String)
			_newPassword = value
		End Set
	End Property

	<MaxLength(225, ErrorMessageResourceName:="LengthUserPassword",
		ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
	DataType(DataType.Password), DisplayName("New Password Verification")>
	Public Property NewPasswordVerification() As String
		Get
			Return _newPasswordVerification
		End Get
		Set(ByVal value As String)
			_newPasswordVerification = value
		End Set
	End Property

	<DisplayName("Remember me?")>
	Private Property RememberMe() As Boolean
		Get
			Return _rememberMe
		End Get
		Set(ByVal value As Boolean)
			_rememberMe = value
		End Set
	End Property
End Class


''' <summary>
''' Marked Serializable so runtime serializers can persist its two private backing fields.
''' </summary>
<Serializable()>
Public Class CustomPrincipalSerializeModel
	Private _UserName As String
	Public Property UserName() As String
		Get
			Return _UserName
		End Get
		Set(ByVal value As String)
			_UserName = value
		End Set
	End Property

	Private _ID As Guid
	Public Property ID() As Guid
		Get
			Return _ID
		End Get
		Set(ByVal value As Guid)
			_ID = value
		End Set
	End Property

End Class
