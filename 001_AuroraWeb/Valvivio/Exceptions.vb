''' <summary>
''' Thrown by Save when a business object breaks its rules; lists every broken rule.
''' </summary>
Public Class ValvivioValidationException
    Inherits Exception

    Public ReadOnly Property InvalidPropertyErrors As List(Of ValvivioValidationError)

    Public Sub New(errors As List(Of ValvivioValidationError))
        MyBase.New(If(errors IsNot Nothing AndAlso errors.Count > 0, errors(0).ErrorMessage, "Validation failed."))
        InvalidPropertyErrors = errors
    End Sub
End Class

''' <summary>
''' Thrown when a row changed or vanished in the database since it was read.
''' </summary>
Public Class ValvivioConcurrencyException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Thrown by sign-in and password change once a user has used up the allowed failed attempts.
''' </summary>
Public Class FailedLoginAttemptsExceededException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Thrown by sign-in when every licensed client seat is taken.
''' </summary>
Public Class NoLicensesAvailableException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Thrown by sign-in when the client is older than the database requires.
''' </summary>
Public Class ValvivioClientOutOfDateException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Thrown by sign-in when the database schema is not the version this library works with.
''' </summary>
Public Class ValvivioDatabaseVersionException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
