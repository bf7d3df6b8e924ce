' Builds a TransactionReportViewModel from posted values for an MVC request, reusing a model
' already on the binding context or creating a new one. Posted values are read only when the
' current user is in the CanRunReports role. The generic GetValue and the en-US GetDate helpers
' turn each key into a typed value or a default. Times come from separate hour, minute and second
' fields or fall back to the parsed dates' time of day, and every ID list is rebuilt from the
' post. Whether or not the role check passes, ApplyProperties runs last and its errors are copied
' into ModelState.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports System.Web, System
Imports System.Web.Mvc
Imports Valvivio

#End Region

Public Class TransactionReportViewModelModelBinder
	Implements IModelBinder
	Public Function BindModel(ByVal controllerContext As ControllerContext, ByVal bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel

		Dim form = controllerContext.HttpContext.Request.Form

		Dim model As TransactionReportViewModel
		' Reusing an existing model keeps values set before binding; anything not overwritten
		' below stays as it was.
		If (bindingContext.Model IsNot Nothing) AndAlso TypeOf bindingContext.Model Is TransactionReportViewModel Then
			model = CType(bindingContext.Model, TransactionReportViewModel)
		Else
			model = New TransactionReportViewModel()
		End If

		' Without this role nothing posted is read, and the model only goes through
		' ApplyProperties.
		If HttpContext.Current.User.IsInRole("CanRunReports") Then

			' Read Properties we need to generate the TransactionReportSettingsPanel
			Dim vmId = GetValue(Of Guid)(bindingContext, "VMID")
			Dim selectedTab = GetValue(Of String)(bindingContext, "SelectedTab")
			Dim previousSiteId = GetValue(Of Guid)(bindingContext, "previousSiteID")
			Dim selectedSiteID = GetValue(Of Guid)(bindingContext, "SelectedSiteID")
			Dim fromDateString = GetValue(Of String)(bindingContext, "FromDateString")
			Dim toDateString = GetValue(Of String)(bindingContext, "ToDateString")
			' Parsed separately from the raw strings so both the text and the Date value are kept;
			' text outside the three accepted formats gives Nothing.
			Dim fromDate = GetDate(bindingContext, "FromDateString")
			Dim toDate = GetDate(bindingContext, "ToDateString")
			Dim dateSettings = GetValue(Of Valvivio.Enums.DateSettings)(bindingContext, "DateSettings")
			Dim lastNumberOfDaysText = GetValue(Of String)(bindingContext, "LastNumberOfDaysText")
			Dim allTransactions = GetValue(Of Boolean)(bindingContext, "AllTransactions")
			Dim selectedTimeOnly = GetValue(Of Boolean)(bindingContext, "SelectedTimeOnly")
			Dim includeReportSettings = GetValue(Of Boolean)(bindingContext, "IncludeReportSettings")
			Dim includeSiteReportColumn = GetValue(Of Boolean)(bindingContext, "IncludeSiteReportColumn")
			Dim includeACUReportColumn = GetValue(Of Boolean)(bindingContext, "IncludeACUReportColumn")
			Dim includePersonReportColumn = GetValue(Of Boolean)(bindingContext, "IncludePersonReportColumn")
			Dim includeCredentialReportColumn = GetValue(Of Boolean)(bindingContext, "IncludeCredentialReportColumn")
			Dim _SelectedRegionalTimeZone = GetValue(Of String)(bindingContext, "SelectedRegionalTimeZone")

			Dim fromTimeValue = bindingContext.ValueProvider.GetValue("FromDateTime")
			Dim toTimeValue = bindingContext.ValueProvider.GetValue("ToDateTime")

			Dim fromTime As TimeSpan? = Nothing
			Dim toTime As TimeSpan? = Nothing

			Dim fromTime2 = bindingContext.ValueProvider.GetValue("FromTime")
			Dim toTime2 = bindingContext.ValueProvider.GetValue("ToTime")

			' The three posted parts fill hours, minutes and seconds with zero days, so 14, 30 and
			' 0 give 14:30:00. Each part goes through CInt, whose exceptions are not caught in
			' this method.
			If (fromTimeValue IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(fromTimeValue.AttemptedValue)) Then
				fromTime = New TimeSpan(0, CInt(fromTimeValue.RawValue(0)), CInt(fromTimeValue.RawValue(1)), CInt(fromTimeValue.RawValue(2)))
			Else
				' When no separate time is posted, the time of day of the parsed date is used: a
				' FromDateString ending in 08:15:00 gives 08:15:00, and a date-only string gives
				' 00:00:00.
				If fromDate.HasValue Then
					fromTime = New TimeSpan(fromDate.Value.Hour, fromDate.Value.Minute, fromDate.Value.Second)
				End If
			End If

			If (toTimeValue IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(toTimeValue.AttemptedValue)) Then
				toTime = New TimeSpan(0, CInt(toTimeValue.RawValue(0)), CInt(toTimeValue.RawValue(1)), CInt(toTimeValue.RawValue(2)))
			Else
				If toDate.HasValue Then
					toTime = New TimeSpan(toDate.Value.Hour, toDate.Value.Minute, toDate.Value.Second)
				End If
			End If
			model.SelectedRegionalTimeZone = _SelectedRegionalTimeZone


			' When we are resetting a report, we'll have blank dates and no selected site
			'	We want to mimic the controller's definitions for empty values for dates and site
			'	The new report wizard or the settings panel should have no edited values so that it
			'	looks like its blank.


            If Not Object.Equals(previousSiteId, Guid.Empty) Then

				' Only a non-empty previous site Guid lets AllTransactions and the transaction
				' type list be replaced; otherwise they keep the model's current values.
				model.AllTransactions = allTransactions
				' reset selected transactiontypes list.
				model.TransactionTypes.Clear()

				' Retrieve the selected transaction types.
				' Normally, you must use the same control id/name as the viewmodel member
				' or this won't work.
				Dim selectedTransactionTypes = GetValue(Of Valvivio.Enums.TransactionType())(bindingContext, "TransactionTypes")

				' A missing or unconvertible TransactionTypes value comes back as Nothing from
				' GetValue, leaving the cleared list empty.
				If selectedTransactionTypes IsNot Nothing Then
					If selectedTransactionTypes.Count > 0 Then
						For Each selectedTransactionType In selectedTransactionTypes
							model.TransactionTypes.Add(selectedTransactionType)
						Next
					End If
				End If

            End If

            ' These are copied unconditionally; a missing key yields False or Guid.Empty from
            ' GetValue.
            model.VMID = vmId
            model.SelectedTimeOnly = selectedTimeOnly
            model.IncludeReportSettings = includeReportSettings
            model.IncludeSiteReportColumn = includeSiteReportColumn
            model.IncludeACUReportColumn = includeACUReportColumn
            model.IncludePersonReportColumn = includePersonReportColumn
			model.IncludeCredentialReportColumn = includeCredentialReportColumn
			' Each list is read as a Guid array; a missing key or any single entry that does not
			' convert makes the whole array Nothing.
			Dim selectedPanelIDs = GetValue(Of Guid())(bindingContext, "PanelIDs")
			Dim selectedDoorIDs = GetValue(Of Guid())(bindingContext, "DoorIDs")
			Dim selectedAuxiliaryOutputIDs = GetValue(Of Guid())(bindingContext, "AuxiliaryOutputIDs")
			Dim selectedInputIDs = GetValue(Of Guid())(bindingContext, "InputIDs")
			Dim selectedIOCBOutputIDs = GetValue(Of Guid())(bindingContext, "IOCBOutputIDs")
			Dim selectedIOCBInputIDs = GetValue(Of Guid())(bindingContext, "IOCBInputIDs")
			Dim selectedFloorIDs = GetValue(Of Guid())(bindingContext, "FloorIDs")
			Dim selectedIntrusionPartitionIDs = GetValue(Of Guid())(bindingContext, "IntrusionPartitionIDs")
			Dim selectedIntrusionZoneIDs = GetValue(Of Guid())(bindingContext, "IntrusionZoneIDs")
			Dim selectedIntrusionAreaIDs = GetValue(Of Guid())(bindingContext, "IntrusionAreaIDs")
			Dim selectedScheduleIDs = GetValue(Of Guid())(bindingContext, "ScheduleIDs")
			Dim selectedPeopleIDs = GetValue(Of Guid())(bindingContext, "PeopleIDs")
			Dim selectedCommonOptionalFieldIDs = GetValue(Of Guid())(bindingContext, "CommonOptionalFieldIDs")

			model.SelectedTab = selectedTab
			model.SelectedSiteID = selectedSiteID
            ' The date strings follow the same previous-site rule as the transaction types, so a
            ' reset keeps the model's existing text.
            If Not Object.Equals(previousSiteId, Guid.Empty) Then
                model.FromDateString = fromDateString
                model.ToDateString = toDateString
            End If
            ' Unparsed dates default to the current local time, and missing times default to
            ' 00:00:00 and 23:59:59, so the default time range spans a whole day.
            model.FromDate = If(fromDate.HasValue, fromDate, Now)
            model.ToDate = If(toDate.HasValue, toDate, Now)
            model.FromDateTime = If(fromTime.HasValue, fromTime, New TimeSpan(0, 0, 0, 0))
            model.ToDateTime = If(toTime.HasValue, toTime, New TimeSpan(23, 59, 59))
            model.LastNumberOfDaysText = lastNumberOfDaysText
			model.DateSettings = dateSettings
			' Every id list is cleared here, so posted ids replace whatever the model already holds.
			model.PanelIDs.Clear()
			model.DoorIDs.Clear()
			model.AuxiliaryOutputIDs.Clear()
			model.InputIDs.Clear()
			model.IOCBOutputIDs.Clear()
			model.IOCBInputIDs.Clear()
			model.FloorIDs.Clear()
			model.IntrusionPartitionIDs.Clear()
			model.IntrusionZoneIDs.Clear()
			model.IntrusionAreaIDs.Clear()
			model.ScheduleIDs.Clear()
			model.PeopleIDs.Clear()
			model.CommonOptionalFieldIDs.Clear()
			' AddRange runs only for non-empty arrays, so an ID list left out of the post stays
			' empty after the clear above.
			If selectedPanelIDs IsNot Nothing AndAlso selectedPanelIDs.Count > 0 Then
				model.PanelIDs.AddRange(selectedPanelIDs)
			End If
			If selectedDoorIDs IsNot Nothing AndAlso selectedDoorIDs.Count > 0 Then
				model.DoorIDs.AddRange(selectedDoorIDs)
			End If
			If selectedAuxiliaryOutputIDs IsNot Nothing AndAlso selectedAuxiliaryOutputIDs.Count > 0 Then
				model.AuxiliaryOutputIDs.AddRange(selectedAuxiliaryOutputIDs)
			End If
			If selectedInputIDs IsNot Nothing AndAlso selectedInputIDs.Count > 0 Then
				model.InputIDs.AddRange(selectedInputIDs)
			End If
			If selectedIOCBOutputIDs IsNot Nothing AndAlso selectedIOCBOutputIDs.Count > 0 Then
				model.IOCBOutputIDs.AddRange(selectedIOCBOutputIDs)
			End If
			If selectedIOCBInputIDs IsNot Nothing AndAlso selectedIOCBInputIDs.Count > 0 Then
				model.IOCBInputIDs.AddRange(selectedIOCBInputIDs)
			End If
			If selectedFloorIDs IsNot Nothing AndAlso selectedFloorIDs.Count > 0 Then
				model.FloorIDs.AddRange(selectedFloorIDs)
			End If
			If selectedIntrusionPartitionIDs IsNot Nothing AndAlso selectedIntrusionPartitionIDs.Count > 0 Then
				model.IntrusionPartitionIDs.AddRange(selectedIntrusionPartitionIDs)
			End If
			If selectedIntrusionZoneIDs IsNot Nothing AndAlso selectedIntrusionZoneIDs.Count > 0 Then
				model.IntrusionZoneIDs.AddRange(selectedIntrusionZoneIDs)
			End If
			If selectedIntrusionAreaIDs IsNot Nothing AndAlso selectedIntrusionAreaIDs.Count > 0 Then
				model.IntrusionAreaIDs.AddRange(selectedIntrusionAreaIDs)
			End If
			If selectedScheduleIDs IsNot Nothing AndAlso selectedScheduleIDs.Count > 0 Then
				model.ScheduleIDs.AddRange(selectedScheduleIDs)
			End If
			If selectedPeopleIDs IsNot Nothing AndAlso selectedPeopleIDs.Count > 0 Then
				model.PeopleIDs.AddRange(selectedPeopleIDs)
			End If
			If selectedCommonOptionalFieldIDs IsNot Nothing AndAlso selectedCommonOptionalFieldIDs.Count > 0 Then
				model.CommonOptionalFieldIDs.AddRange(selectedCommonOptionalFieldIDs)
			End If

		End If

		' Runs even when the role check failed. Each entry's key becomes the ModelState key and
		' its Value's Message becomes the error text, so ApplyProperties must return key/value
		' pairs whose values expose Message.
		Dim errors = model.ApplyProperties()
		For Each item In errors
			bindingContext.ModelState.AddModelError(item.Key, item.Value.Message)
		Next
		Return model
	End Function

	''' <summary>
	''' Returns the type's default (Nothing, Guid.Empty, False, or the enum's zero value) when the
	''' key is absent or the conversion throws, so callers cannot tell a missing value from a failed
	''' one.
	''' </summary>
	Friend Shared Function GetValue(Of T)(ByVal bindingContext As ModelBindingContext,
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
	''' Parses month-first with en-US culture and only these three formats. Any other text gives
	''' Nothing. The HH and H specifiers read the hour on a 24-hour clock.
	''' </summary>
	Friend Shared Function GetDate(ByVal bindingContext As ModelBindingContext,
								   ByVal key As String) As Date?

		' ParseExact tries the formats array in order; with DateTimeStyles.None, surrounding
		' spaces make the text fail. A present key with empty text also throws inside ParseExact
		' and gives Nothing.
		Dim result As Date? = Nothing
		Dim kvp = bindingContext.ValueProvider.GetValue(key)

		Dim formats As String() = {"MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy H:mm:ss"}
		If kvp Is Nothing Then Return result

		Try
			result = DateTime.ParseExact(CType(kvp.ConvertTo(GetType(String)), String), formats, New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None)
		Catch ex As Exception
			result = Nothing
		End Try

		Return result

	End Function

End Class
