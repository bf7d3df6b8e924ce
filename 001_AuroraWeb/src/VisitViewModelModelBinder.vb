' Builds a VisitViewModel from posted values, reusing a model already on the binding context or
' creating one. Only users in the Edit-Visits or Add-Visits role get posted values applied. Person
' and visit IDs are set only when the model has no Person or Visit yet, and security failures are
' turned into model errors. GetDate and GetTime add ModelState errors for text that will not
' parse, and once all values are set, ApplyProperties reports further errors into ModelState.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.Security
Imports System.Web, System
Imports System.Web.Mvc

#End Region

Public Class VisitViewModelModelBinder
    Implements IModelBinder
    Public Function BindModel(ByVal controllerContext As ControllerContext, ByVal bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel

        Dim form = controllerContext.HttpContext.Request.Form
        Dim model As VisitViewModel
        If (bindingContext.Model IsNot Nothing) AndAlso TypeOf bindingContext.Model Is VisitViewModel Then
            model = CType(bindingContext.Model, VisitViewModel)
        Else
            model = New VisitViewModel()
        End If

        ' Either role is enough; with neither, the model is returned as it came and
        ' ApplyProperties is not run.
        If HttpContext.Current.User.IsInRole("Edit-Visits") _
            Or HttpContext.Current.User.IsInRole("Add-Visits") Then

            Dim personID = GetValue(Of Guid)(bindingContext, "PersonID")
            Dim visitID = GetValue(Of Guid)(bindingContext, "VisitID")
            Dim arrivalDate = GetDate(bindingContext, "ArrivalDate")
            Dim departureDate = GetDate(bindingContext, "DepartureDate")
            Dim comment = GetValue(Of String)(bindingContext, "Comment")
            Dim statusValue = GetValue(Of Integer)(bindingContext, "StatusValue")
            Dim PerformSave = GetValue(Of Boolean)(bindingContext, "PerformSave")

            Dim attendeeIDs As New List(Of Guid)
            Dim attendees = GetValue(Of String)(bindingContext, "AttendeeIDs")
            ' Read as a string array and parsed entry by entry, so a malformed entry is skipped
            ' rather than failing the list: "abc" plus one valid Guid yields a single ID.
            Dim attendeeIDItems = GetValue(Of String())(bindingContext, "AttendeeIDs")
            If attendeeIDItems IsNot Nothing Then
                For Each item In attendeeIDItems
                    Dim result As Guid
                    If Guid.TryParse(item, result) Then
                        attendeeIDs.Add(result)
                    End If
                Next
            End If

            Dim arrivalTime As TimeSpan? = GetTime(bindingContext, "ArrivalTime", "The arrival time is not valid.")
            Dim departureTime As TimeSpan? = GetTime(bindingContext, "DepartureTime", "The departure time is not valid.")

            ' An already loaded Person is left as is. A SecurityException from the setter becomes
            ' a model-wide error under the empty key, and binding goes on.
            If model.Person Is Nothing Then
                Try
                    model.PersonID = personID
                Catch ex As SecurityException
                    bindingContext.ModelState.AddModelError("", ex.Message)
                End Try
            End If
            If model.Visit Is Nothing Then
                Try
                    model.VisitID = visitID
                Catch ex As SecurityException
                    bindingContext.ModelState.AddModelError("", ex.Message)
                End Try
            End If

            ' Copied even after an ID setter failed; a missing StatusValue binds as 0 and a
            ' missing PerformSave as False.
            model.StatusValue = statusValue
            model.ArrivalDate = arrivalDate
            model.DepartureDate = departureDate
            model.AttendeeIDs = attendeeIDs
            model.Comment = comment
            model.PerformSave = PerformSave
            model.ArrivalTime = arrivalTime
            model.DepartureTime = departureTime

            ' Each key of the returned collection becomes the ModelState key for its Message.
            Dim errors = model.ApplyProperties()
            If errors.Count > 0 Then
                For Each key In errors.Keys
                    bindingContext.ModelState.AddModelError(key, errors(key).Message)
                Next
            End If

        End If

        Return model
    End Function

    ''' <summary>
    ''' Returns Default(T) when the key is missing or conversion throws, for example Guid.Empty for
    ''' an absent PersonID.
    ''' </summary>
    Private Function GetValue(Of T)(ByVal bindingContext As ModelBindingContext,
                                          ByVal key As String) As T

        Dim result As T = Nothing

        Dim kvp = bindingContext.ValueProvider.GetValue(key)

        If kvp Is Nothing Then Return result

        Try
            result = CType(kvp.ConvertTo(GetType(T)), T)
        Catch ex As Exception
            result = Nothing
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Arrival and departure post only hour and minute, so seconds are always 0. For example, 9
    ''' and 15 give 09:15:00. A missing or empty value gives Nothing; one that is not a time also
    ''' records the message under the key.
    ''' </summary>
    Private Shared Function GetTime(bindingContext As ModelBindingContext, key As String, message As String) As TimeSpan?
        Dim value = bindingContext.ValueProvider.GetValue(key)
        If value Is Nothing OrElse String.IsNullOrEmpty(value.AttemptedValue) Then Return Nothing
        Try
            Return New TimeSpan(0, CInt(value.RawValue(0)), CInt(value.RawValue(1)), 0)
        Catch ex As Exception
            ' Storing the posted value before the error lets the form redisplay what the user
            ' typed.
            bindingContext.ModelState.SetModelValue(key, value)
            bindingContext.ModelState.AddModelError(key, message)
            Return Nothing
        End Try
    End Function

    Friend Shared Function GetDate(ByVal bindingContext As ModelBindingContext,
                                   ByVal key As String) As Date?

        Dim result As Date? = Nothing
        Dim kvp = bindingContext.ValueProvider.GetValue(key)

        Dim formats As String() = {"MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy H:mm:ss"}
        If kvp Is Nothing Then Return result

        Try
            ' Uses the same en-US formats as the other binders' GetDate, but records a failure
            ' when the text is non-empty: posting "tomorrow" adds "The value 'tomorrow' is not a
            ' valid date." under the key, while empty text gives Nothing silently.
            result = DateTime.ParseExact(CType(kvp.ConvertTo(GetType(String)), String), formats, New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None)
        Catch ex As Exception
            result = Nothing
            If Not String.IsNullOrEmpty(kvp.AttemptedValue) Then
                bindingContext.ModelState.SetModelValue(key, kvp)
                bindingContext.ModelState.AddModelError(key, "The value '" & kvp.AttemptedValue & "' is not a valid date.")
            End If
        End Try

        Return result

    End Function
End Class
