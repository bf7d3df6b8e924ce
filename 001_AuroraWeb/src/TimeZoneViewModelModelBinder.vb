' Builds a TimeZoneSettingsBySiteViewModel from posted values for an MVC action. It reuses a model
' already in the binding context, or creates one from the posted ID and SiteID. When the time zone
' exists and is not deleted, it pushes the name, holiday periods, regular periods and off times
' into the model through its Apply methods. Failures are recorded as ModelState errors rather than
' thrown, and the model is returned either way. GetValue reads each key through the value provider
' and gives the type's default when the key is absent or cannot be converted.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports AuroraWeb.HtmlHelpers

Public Class TimeZoneViewModelModelBinder
    Implements IModelBinder

    Function BindModel(ByVal controllerContext As ControllerContext, ByVal bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel

        'Binds the ViewModel based on the posted 'form' which are in the context
        Dim form = controllerContext.HttpContext.Request.Form

        ' A missing or unconvertible ID gives the default Guid, and a new model is then built with
        ' that value.
        Dim timeZoneID = GetValue(Of Guid)(bindingContext, "ID")
        Dim siteID = GetValue(Of Guid)(bindingContext, "SiteID")

        Dim result As TimeZoneSettingsBySiteViewModel

        ' An instance of the right type that is already supplied is reused; anything else is
        ' replaced by a new model keyed on the posted IDs.
        If bindingContext.Model Is Nothing OrElse Not TypeOf bindingContext.Model Is TimeZoneSettingsBySiteViewModel Then
            result = New TimeZoneSettingsBySiteViewModel(timeZoneID, siteID)
        Else
            result = CType(bindingContext.Model, TimeZoneSettingsBySiteViewModel)
        End If

        ' A missing or invalid PerformSave value reads as False.
        Dim performSave = GetValue(Of Boolean)(bindingContext, "PerformSave")
        result.PerformSave = performSave

        'We don't really need to bind the site, and the ID may not necessarily
        ' be posted, so we'll just assign the values
        If result.Site Is Nothing Then
            result.SiteID = siteID
        End If

        'Likewise bind the ID of the TimeZone
        If result.TimeZone Is Nothing Then
            result.TimeZoneID = timeZoneID
        End If
        'and retrieve the TimeZone
        If result.TimeZone IsNot Nothing AndAlso result.TimeZone.WasDeleted Then
            result.TimeZone = Nothing
        End If

        'if the time zone exists
        If result.TimeZone IsNot Nothing Then

            Dim allTimeValidationErrors As Dictionary(Of String, ValidationException) = Nothing

            Dim name = GetValue(Of String)(bindingContext, "Name")
            Dim selectedTab = GetValue(Of String)(bindingContext, "SelectedTab")
            Dim changesMade = GetValue(Of String)(bindingContext, "ChangesMade")
            ' For example, "3,7" gives {"3","7"}. An absent value gives an empty array, so
            ' ChangedIDs is never Nothing.
            Dim changedIDs As String() = If(changesMade IsNot Nothing, changesMade.Split(","c), New String() {})

            result.ChangedIDs = changedIDs

            Dim timeZoneTimePeriodStarts = GetValue(Of String())(bindingContext, "TimeZoneTimePeriodStarts")
            Dim timeZoneTimePeriodEnds = GetValue(Of String())(bindingContext, "TimeZoneTimePeriodEnds")
            Dim deletedTimeZoneTimePeriods = GetValue(Of String())(bindingContext, "DeletedTimeZoneTimePeriods")

            Dim timeZoneHolidayStarts As New List(Of String())
            Dim timeZoneHolidayEnds As New List(Of String())
            Dim deletedHolidayTimes As New List(Of String())

            'Retrieve the holiday time periods
            For i As Integer = 0 To result.TimeZone.HolidayTimePeriods.Count - 1
                Dim thisStarts = GetValue(Of String())(bindingContext, String.Format("TimeZoneHoliday{0}Starts", i))
                Dim thisEnds = GetValue(Of String())(bindingContext, String.Format("TimeZoneHoliday{0}Ends", i))

                timeZoneHolidayStarts.Add(thisStarts)
                timeZoneHolidayEnds.Add(thisEnds)

                Dim deletedTimes = GetValue(Of String())(bindingContext, String.Format("DeletedHoliday{0}Times", i))
                deletedHolidayTimes.Add(deletedTimes)
            Next

            Dim addedDefaultOffTimes = GetValue(Of String())(bindingContext, "AddedDefaultOffTimes")
            Dim deletedOffDefaultTimes = GetValue(Of String())(bindingContext, "DeletedDefaultOffTimes")
            Dim addedHolidayOffTimes = GetValue(Of String())(bindingContext, "AddedHolidayOffTimes")
            Dim deletedHolidayOffTimes = GetValue(Of String())(bindingContext, "DeletedHolidayOffTimes")

            ' Absent or unparsable integers become 0.
            Dim defaultOffDays = GetValue(Of Integer)(bindingContext, "defaultOffDays")
            Dim defaultOffTimeHour = GetValue(Of Integer)(bindingContext, "defaultOffTimeHour")
            Dim defaultOffTimeMinute = GetValue(Of Integer)(bindingContext, "defaultOffTimeMinute")

            result.Name = name
            result.SelectedTab = selectedTab

            ' For each holiday, deletions are applied before new periods. Ends are passed whenever
            ' starts were posted, even if the ends themselves are Nothing.
            For i As Integer = 0 To timeZoneHolidayStarts.Count - 1
                If deletedHolidayTimes(i) IsNot Nothing Then
                    result.ApplyDeletedHolidayTimePeriods(i, deletedHolidayTimes(i))
                End If

                If timeZoneHolidayStarts(i) IsNot Nothing Then
                    result.ApplyHolidayTimePeriods(i, timeZoneHolidayStarts(i), timeZoneHolidayEnds(i))
                End If
            Next

            ' If any Apply call throws, the time zone's pending changes are rejected. An existing
            ' zone is also reloaded from source, so later steps work on reverted data.
            Try
                result.ApplyDeletedTimePeriods(deletedTimeZoneTimePeriods)

                ' EPlex schedules return their errors as a list instead of throwing. Other types
                ' apply periods, then off times, then ApplyTimeZoneTimePeriods, in that order.
                If result.TimeZone.Type = Valvivio.Enums.ScheduleTypes.EPlex Then
                    Dim errors = result.ApplyEPlexTimePeriods(timeZoneTimePeriodStarts, timeZoneTimePeriodEnds)
                    If errors.Count > 0 Then
                        For Each msg As String In errors
                            bindingContext.ModelState.AddModelError("", msg)
                        Next
                    End If
                Else
                    result.ApplyTimePeriods(timeZoneTimePeriodStarts, timeZoneTimePeriodEnds)

                    ' This stays Nothing when the EPlex branch runs or an exception occurs before
                    ' this assignment, which is why it is null-checked before use.
                    allTimeValidationErrors = result.ApplyDefaultOffTimes(defaultOffDays, defaultOffTimeHour, defaultOffTimeMinute, addedDefaultOffTimes, deletedOffDefaultTimes, addedHolidayOffTimes, deletedHolidayOffTimes)
                    result.ApplyTimeZoneTimePeriods()
                End If
            Catch vex As ValidationException
                If result.TimeZone IsNot Nothing Then
                    result.TimeZone.RejectChanges()
                    If Not result.TimeZone.IsNew Then
                        result.RefreshFromSource()
                    End If
                End If
                ' A validation message is shown as is, while any other exception gets the generic
                ' InvalidTimDetails resource text.
                bindingContext.ModelState.AddModelError("", vex.Message)
            Catch ex As Exception
                If result.TimeZone IsNot Nothing Then
                    result.TimeZone.RejectChanges()
                    If Not result.TimeZone.IsNew Then
                        result.RefreshFromSource()
                    End If
                End If
                bindingContext.ModelState.AddModelError("", RetrieveResource("InvalidTimDetails"))
            End Try

            ' ApplyProperties runs even after a caught exception, so property errors are reported
            ' alongside time errors.
            Dim allPropValidationErrors = result.ApplyProperties

            If allPropValidationErrors.Count > 0 Then
                For Each key In allPropValidationErrors.Keys
                    ' Each dictionary key becomes the ModelState key, so the message attaches to
                    ' that field rather than to the model as a whole.
                    bindingContext.ModelState.AddModelError(key, allPropValidationErrors(key).Message)
                Next
            End If

            If allTimeValidationErrors IsNot Nothing AndAlso allTimeValidationErrors.Count > 0 Then
                For Each key In allTimeValidationErrors.Keys
                    bindingContext.ModelState.AddModelError(key, allTimeValidationErrors(key).Message)
                Next
            End If

        Else
            bindingContext.ModelState.AddModelError("", RetrieveResource("ScheduleNoLongerExists"))
        End If

        ' Errors live only in ModelState, so the model comes back whether or not binding
        ' succeeded.
        Return result

    End Function

    ''' <summary>
    ''' Returns Nothing, meaning the default of T (0, False, or a null reference), when the key is
    ''' missing.
    ''' </summary>
    Private Function GetValue(Of T)(ByVal bindingContext As System.Web.Mvc.ModelBindingContext, ByVal key As String) As T
        Dim result As T = Nothing
        Dim vpr = bindingContext.ValueProvider.GetValue(key)
        If vpr IsNot Nothing Then
            Try
                ' A failed conversion is swallowed and yields the same default as a missing key,
                ' so bad input cannot be told apart from absent input.
                result = CType(vpr.ConvertTo(GetType(T)), T)
            Catch ex As Exception
                result = Nothing
            End Try
        End If
        Return result
    End Function

End Class
