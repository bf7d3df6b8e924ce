Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Class-level rule: two properties of the object must hold equal values.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=True)>
Public NotInheritable Class PropertiesMustMatchAttribute
    Inherits ValidationAttribute

    Private ReadOnly _typeId As New Object()

    Public Sub New(originalProperty As String, confirmProperty As String)
        Me.OriginalProperty = originalProperty
        Me.ConfirmProperty = confirmProperty
    End Sub

    Public ReadOnly Property ConfirmProperty As String
    Public ReadOnly Property OriginalProperty As String

    ''' <summary>
    ''' Distinct per instance, so several rules on one class are all kept.
    ''' </summary>
    Public Overrides ReadOnly Property TypeId As Object
        Get
            Return _typeId
        End Get
    End Property

    Public Overrides Function FormatErrorMessage(name As String) As String
        Return String.Format(Globalization.CultureInfo.CurrentUICulture, ErrorMessageString, OriginalProperty, ConfirmProperty)
    End Function

    Public Overrides Function IsValid(value As Object) As Boolean
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(value)
        Return Object.Equals(properties.Find(OriginalProperty, True).GetValue(value), properties.Find(ConfirmProperty, True).GetValue(value))
    End Function
End Class
