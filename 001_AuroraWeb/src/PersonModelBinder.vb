' Copies posted form values onto the Person already held in the binding context, but only for
' users in the Edit-People role. Each field is read through GetValue and compared with the
' Person's current value. It is assigned only when the two differ. A ValidationException thrown by
' a Person setter becomes a model-state error under that field's key, and binding continues with
' the next field. The same Person instance is returned whether or not anything changed.
Imports System.Web.Mvc
Imports Valvivio

Public Class PersonModelBinder
    Implements IModelBinder

    Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel
        Dim form = controllerContext.HttpContext.Request.Form
        ' The binder updates the model MVC has already placed in the context rather than creating
        ' one; when that model is not a Person, cPerson is Nothing.
        Dim cPerson = TryCast(bindingContext.Model, Person)


        ' Without Edit-People nothing is read from the request and the model is returned
        ' untouched.
        If Web.HttpContext.Current.User.IsInRole("Edit-People") Then
            Dim cGivenName = Me.GetValue(Of String)(bindingContext, "GivenName")
            Dim cSurname = Me.GetValue(Of String)(bindingContext, "Surname")
            Dim cComment = Me.GetValue(Of String)(bindingContext, "Comment")
            Dim cIsActive = Me.GetValue(Of Boolean)(bindingContext, "IsActive")
            Dim cAccess = Me.GetValue(Of Boolean)(bindingContext, "Accessibility")

            ' GetValue yields Guid.Empty when Type is missing or unparsable; the lookup then
            ' returns Nothing unless a configured person type has that ID.
            Dim cTypeId = Me.GetValue(Of Guid)(bindingContext, "Type")
            Dim cPersonType = (From t In ApplicationSettings.PersonTypes Where Object.Equals(t.ID, cTypeId)).FirstOrDefault

            ' Comparing before assigning means a setter, and its validation, only runs for a value
            ' that actually differs from the stored one.
            If cGivenName <> cPerson.GivenName Then
                Try
                    cPerson.GivenName = cGivenName
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("GivenName", ex.Message)
                End Try
            End If

            If cSurname <> cPerson.Surname Then
                Try
                    cPerson.Surname = cSurname
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("Surname", ex.Message)
                End Try
            End If

            ' MiddleName is read and applied only when the feature is switched on in application
            ' settings.
            If ApplicationSettings.AppSettings.MiddleNameEnabled = True Then
                Dim cMiddleName = Me.GetValue(Of String)(bindingContext, "MiddleName")
                If cMiddleName <> cPerson.MiddleName Then
                    Try
                        cPerson.MiddleName = cMiddleName
                    Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                        bindingContext.ModelState.AddModelError("MiddleName", ex.Message)
                    End Try
                End If
            End If

            If cComment <> cPerson.Comment Then
                Try
                    cPerson.Comment = cComment
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("Comment", ex.Message)
                End Try
            End If

            ' A Boolean key that is absent from the request reads as False, so a form that omits
            ' IsActive clears the flag on the person.
            If cIsActive <> cPerson.IsActive Then
                Try
                    cPerson.IsActive = cIsActive
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("IsActive", ex.Message)
                End Try
            End If


            If cAccess <> cPerson.Accessibility Then
                Try
                    cPerson.Accessibility = cAccess
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("Accessibility", ex.Message)
                End Try
            End If


            ' A Nothing type is skipped, so an unmatched or missing ID leaves the person's current
            ' type in place instead of clearing it.
            If (cPersonType Is Nothing = False AndAlso cPersonType <> cPerson.Type) Then
                Try
                    cPerson.Type = cPersonType
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("Type", ex.Message)
                End Try
            End If
        End If
        Return cPerson
    End Function

    ''' <summary>
    ''' Returns the request value for key converted to T, or T's default (Nothing, False, 0,
    ''' Guid.Empty) when the key is absent or conversion throws; callers cannot tell a missing value
    ''' from a default one.
    ''' </summary>
    Private Function GetValue(Of T)(bindingContext As ModelBindingContext, key As String) As T
        GetValue = Nothing
        Dim val = bindingContext.ValueProvider.GetValue(key)
        If val IsNot Nothing Then
            Try
                Return DirectCast(val.ConvertTo(GetType(T)), T)
            Catch ex As Exception

                Return Nothing
            End Try
        End If
    End Function
End Class
