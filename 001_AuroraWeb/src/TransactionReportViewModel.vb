' Holds the form state for a transaction report page and turns it into a configured
' TransactionReport. Page binding fills the dates, times, site, column flags and ID lists.
' ApplyProperties then clears the filter collections on a lazily created report and rebuilds them
' from that state, returning validation errors keyed by form property name. RunTransactionReport
' calls it and, only when no errors come back, runs the report and keeps its Transactions table.
' Device option lists come from one DataSet loaded for the selected site and cached on the
' instance, and site lookups read the current request's ValvivioPrincipal.
Imports System.ComponentModel.DataAnnotations
Imports System.Web, System
Imports Valvivio
Public Class TransactionReportViewModel

    ''' <summary>
    ''' The only anchors SelectedTab will accept; any other value falls back to the first entry.
    ''' </summary>
    Private _filtersTabOptions() As String = {"#transaction-types-tab", "#people-filters-tab", "#device-filters-tab"}
    ''' <summary>
    ''' Starts on the transaction types tab, which is also the fallback used by the SelectedTab
    ''' setter.
    ''' </summary>
    Private _selectedTab As String = "#transaction-types-tab"

    ''' <summary>
    ''' Assigned a new Guid in the constructor. VB is case-insensitive, so _vmid there names this
    ''' auto property's backing field.
    ''' </summary>
    Public Property VMID As Guid
    ''' <summary>
    ''' Exposes the report that ApplyProperties builds. It is Nothing until ApplyProperties has run
    ''' for a user in the CanRunReports role.
    ''' </summary>
    Friend ReadOnly Property TransactionsReport As TransactionReport
        Get
            Return _transReport
        End Get
    End Property

    ''' <summary>
    ''' The ID is the bound value and the source for Devices and the site filter, while
    ''' _selectedSite caches the resolved Site object.
    ''' </summary>
    Private _selectedSiteID As Guid
    Private _selectedSite As Site

    Public Property SelectedSite As Site
        Get
            ' The site is looked up lazily from the sites on the current ValvivioPrincipal. An ID
            ' that is not in that list leaves SelectedSite as Nothing. This requires
            ' HttpContext.Current.User to be a ValvivioPrincipal, or the cast throws.
            If _selectedSite Is Nothing And _selectedSiteID <> Guid.Empty Then
                _selectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If

            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
        End Set
    End Property
    ''' <summary>
    ''' Binding this ID is what selects the site for the device lists and for the site filter in
    ''' ApplyProperties.
    ''' </summary>
    Public Property SelectedSiteID As Guid
        Get
            Return _selectedSiteID
        End Get
        Set(value As Guid)
            _selectedSiteID = value

            ' Guid.Empty skips the lookup, so an earlier resolved site stays in _selectedSite. An
            ' ID not found among the principal's sites sets it to Nothing.
            If _selectedSiteID <> Guid.Empty Then
                _selectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If
        End Set
    End Property
    Private _devices As DataSet
    ''' <summary>
    ''' Holds every device table the option lists read: Panel, Door, DoorReaders, Input, IOCB,
    ''' Floor, Partition, Zone, Area and Schedule.
    ''' </summary>
    Private ReadOnly Property Devices As DataSet
        Get
            ' Loaded at most once per instance. Changing SelectedSiteID after the first read does
            ' not reload it, and it stays Nothing while no site resolves.
            If _devices Is Nothing AndAlso SelectedSite IsNot Nothing Then
                _devices = TransactionReport.GetDevices(New List(Of Guid)(New Guid() {Me.SelectedSiteID}))
            End If

            Return _devices
        End Get
    End Property
    Private _fromDateString As String
    ''' <summary>
    ''' Checked only for format in ApplyProperties. The value sent to the report comes from FromDate
    ''' and FromDateTime, not from this string.
    ''' </summary>
    Public Property FromDateString As String
        Get
            Return _fromDateString
        End Get
        Set(value As String)
            _fromDateString = value
        End Set
    End Property
    Private _toDateString As String
    ''' <summary>
    ''' Like FromDateString, it is only format-checked. ToDate and ToDateTime carry the value the
    ''' report uses.
    ''' </summary>
    Public Property ToDateString As String
        Get
            Return _toDateString
        End Get
        Set(value As String)
            _toDateString = value
        End Set
    End Property
    Private _fromDate As Date
    Private _toDate As Date

    Private _fromTime As Date
    Private _toTime As Date

    ''' <summary>
    ''' The date and the time of day are bound separately into the same _fromDate field, so either
    ''' can be set first without losing the other part.
    ''' </summary>
    Public Property FromDate As Date
        Get
            Return _fromDate
        End Get
        Set(value As Date)
            ' Keeps the stored hour, minute, second and millisecond and replaces only the calendar
            ' date. A bound time of day on value is discarded.
            _fromDate = New Date(value.Year, value.Month, value.Day, _fromDate.Hour, _fromDate.Minute, _fromDate.Second, _fromDate.Millisecond)
        End Set
    End Property

    Public Property ToDate As Date
        Get
            Return _toDate
        End Get
        Set(value As Date)
            ' Same date-only replacement as FromDate, keeping the time that ToDateTime already
            ' stored.
            _toDate = New Date(value.Year, value.Month, value.Day, _toDate.Hour, _toDate.Minute, _toDate.Second, _toDate.Millisecond)
        End Set
    End Property

    ''' <summary>
    ''' The time-of-day half of _fromDate. Reset puts midnight here so the range starts at the
    ''' beginning of the day.
    ''' </summary>
    Public Property FromDateTime As TimeSpan
        Get
            Return Me.FromDate.TimeOfDay
        End Get
        Set(value As TimeSpan)
            ' Keeps the stored date and replaces only the time. A TimeSpan of a day or more still
            ' builds from its Hours component alone.
            _fromDate = New Date(_fromDate.Year, _fromDate.Month, _fromDate.Day, value.Hours, value.Minutes, value.Seconds, value.Milliseconds)
        End Set
    End Property
    Public Property ToDateTime As TimeSpan
        Get
            Return _toDate.TimeOfDay
        End Get
        Set(value As TimeSpan)
            ' Reset sets 23:59:59 here, so the default range covers the whole current day up to
            ' its last second.
            _toDate = New Date(_toDate.Year, _toDate.Month, _toDate.Day, value.Hours, value.Minutes, value.Seconds, value.Milliseconds)
        End Set
    End Property

    ''' <summary>
    ''' Text form of LastNumberOfDays for the form field. Errors from the report's NumberOfDays
    ''' setter are filed under this name in ApplyProperties.
    ''' </summary>
    Public Property LastNumberOfDaysText As String
        Get
            Return LastNumberOfDays.ToString()
        End Get
        Set(value As String)
            Dim result As Integer
            ' TryParse leaves result at 0 on failure, so empty or non-numeric text such as "7x"
            ' stores 0 days rather than raising an error.
            Integer.TryParse(value, result)

            LastNumberOfDays = result
        End Set
    End Property

    Private generatedTransactions As DataTable = Nothing
    ''' <summary>
    ''' Nothing until RunTransactionReport succeeds. It then holds the Transactions table from the
    ''' DataSet the report returned.
    ''' </summary>
    Public ReadOnly Property Transactions As DataTable
        Get
            Return generatedTransactions
        End Get
    End Property
    Public Sub RunTransactionReport()
        ' AndAlso short-circuits, so ApplyProperties only runs when a site is resolved, and the
        ' report only runs when it returned no errors.
        If SelectedSite IsNot Nothing AndAlso Me.ApplyProperties().Count = 0 Then
            Dim ErrorMessage As String = String.Empty
            ' Requests DataSet output so the rows can be read from a table instead of a rendered
            ' file.
            Dim ReportData As DataSet = _transReport.RunReport(Enums.ReportFormat.DataSet, False, False)
            generatedTransactions = ReportData.Tables("Transactions")
        End If

    End Sub

    Private _AllTransactions As Boolean
    ''' <summary>
    ''' Reset sets this to True, but ApplyProperties does not pass it on. The report's own
    ''' AllTransactions flag is set from the count of TransactionTypes instead.
    ''' </summary>
    Public Property AllTransactions As Boolean
        Get
            Return _AllTransactions
        End Get
        Set(value As Boolean)
            _AllTransactions = value
        End Set
    End Property

    Private _DateSettings As Enums.DateSettings
    Public Property DateSettings As Enums.DateSettings
        Get
            Return _DateSettings
        End Get
        Set(value As Enums.DateSettings)
            _DateSettings = value
        End Set
    End Property

    Private _LastNumberOfDays As Integer
    Public Property LastNumberOfDays As Integer
        Get
            Return _LastNumberOfDays
        End Get
        Set(value As Integer)
            _LastNumberOfDays = value
        End Set
    End Property

    Private _SelectedTimeOnly As Boolean
    Public Property SelectedTimeOnly As Boolean
        Get
            Return _SelectedTimeOnly
        End Get
        Set(value As Boolean)
            _SelectedTimeOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The Include flags default to True. ApplyProperties copies only the settings, site, ACU,
    ''' person and credential flags to the report; the ACU flag becomes IncludePanel.
    ''' </summary>
    Private _includeReportSettings As Boolean = True
    Public Property IncludeReportSettings As Boolean
        Get
            Return _includeReportSettings
        End Get
        Set(value As Boolean)
            _includeReportSettings = value
        End Set
    End Property

    Private _includeSiteReportColumn As Boolean = True
    Public Property IncludeSiteReportColumn As Boolean
        Get
            Return _includeSiteReportColumn
        End Get
        Set(value As Boolean)
            _includeSiteReportColumn = value
        End Set
    End Property

    Private _includeACUReportColumn As Boolean = True
    Public Property IncludeACUReportColumn As Boolean
        Get
            Return _includeACUReportColumn
        End Get
        Set(value As Boolean)
            _includeACUReportColumn = value
        End Set
    End Property

    Private _includeDeviceReportColumn As Boolean = True
    ''' <summary>
    ''' Read-only and never changed in this class, so the device column is always reported as
    ''' included.
    ''' </summary>
    Public ReadOnly Property IncludeDeviceReportColumn As Boolean
        Get
            Return _includeDeviceReportColumn
        End Get
    End Property

    Private _includeTransactionReportColumn As Boolean = True
    Public ReadOnly Property IncludeTransactionReportColumn As Boolean
        Get
            Return _includeTransactionReportColumn
        End Get
    End Property

    Private _includePersonReportColumn As Boolean = True
    Public Property IncludePersonReportColumn As Boolean
        Get
            Return _includePersonReportColumn
        End Get
        Set(value As Boolean)
            _includePersonReportColumn = value
        End Set
    End Property

    Private _includeCredentialReportColumn As Boolean = True
    Public Property IncludeCredentialReportColumn As Boolean
        Get
            Return _includeCredentialReportColumn
        End Get
        Set(value As Boolean)
            _includeCredentialReportColumn = value
        End Set
    End Property

    Private _includeTransactionDateReportColumn As Boolean = True
    Public ReadOnly Property IncludeTransactionDateReportColumn As Boolean
        Get
            Return _includeTransactionDateReportColumn
        End Get
    End Property

    Private _transReport As TransactionReport
    ''' <summary>
    ''' Empty until ApplyProperties has created the report. After that it returns whatever settings
    ''' text the report produces.
    ''' </summary>
    Public ReadOnly Property ReportSettings As String
        Get
            If _transReport Is Nothing Then
                Return String.Empty
            End If

            Return _transReport.ReportSettings
        End Get
    End Property

    Public Property SelectedTab As String
        Get
            Return _selectedTab
        End Get
        Set(value As String)
            ' Whitelists the posted value against _filtersTabOptions. Null, blank or unknown
            ' anchors reset to the transaction types tab instead of being stored.
            If String.IsNullOrWhiteSpace(value) OrElse Not _filtersTabOptions.Contains(value) Then
                _selectedTab = "#transaction-types-tab"
                Return
            End If

            _selectedTab = value
        End Set
    End Property

    ''' <summary>
    ''' Puts the form back to its defaults: today's date from 00:00:00 to 23:59:59, all transaction
    ''' types and empty device ID lists.
    ''' </summary>
    Friend Sub Reset()
        ' Written in the first supported format of ApplyProperties, so the default strings pass
        ' its exact-format check.
        Me.FromDateString = Now.Date.ToString("MM/dd/yyyy")
        Me.ToDateString = Now.Date.ToString("MM/dd/yyyy")

        ' Assigns the fields directly because the FromDate and ToDate setters would keep the old
        ' time part. The next two lines then set the times.
        _fromDate = Now.Date
        _toDate = Now.Date

        Me.FromDateTime = New TimeSpan(0, 0, 0)
        Me.ToDateTime = New TimeSpan(23, 59, 59)

        Me.AllTransactions = True

        ' Fills the list with every TransactionType value. In ApplyProperties a full count means
        ' all transactions, with no per-type filters.
        If _transactionTypes Is Nothing Then
            _transactionTypes = New List(Of Enums.TransactionType)(CType(System.Enum.GetValues(GetType(Enums.TransactionType)), Enums.TransactionType()))
        Else
            _transactionTypes.Clear()
            _transactionTypes.AddRange(CType(System.Enum.GetValues(GetType(Enums.TransactionType)), Enums.TransactionType()))
        End If

        ' Clears the ACU, auxiliary output, door, input, IOCB, floor, partition and zone ID lists.
        ' Panel, area, schedule, people and optional-field ID lists are left as they are.
        _selectedAcuIDs.Clear()
        _auxiliaryOutputIDs.Clear()
        _doorIDs.Clear()
        _inputIDs.Clear()
        _iOCBInputIDs.Clear()
        _iOCBOutputIDs.Clear()
        _floorIDs.Clear()
        _intrusionPartitionIDs.Clear()
        _intrusionZoneIDs.Clear()

    End Sub

    ''' <summary>
    ''' Field initializers run before this body, so the ID lists that Reset clears already exist.
    ''' </summary>
    Public Sub New()
        _vmid = Guid.NewGuid()
        Me.Reset()
    End Sub

    ''' <summary>
    ''' Rebuilds the report from the bound state and returns errors keyed by the form property they
    ''' belong to. The result is empty when the user lacks the CanRunReports role, and then nothing
    ''' on the report changes.
    ''' </summary>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
        Dim results As New Dictionary(Of String, ValidationException)
        If HttpContext.Current.User.IsInRole("CanRunReports") Then
            ' The report is created once and reused, so each call must clear the old filters
            ' before adding new ones.
            If _transReport Is Nothing Then _transReport = New TransactionReport()

            ' ToList takes a snapshot, so removing items does not change the collection being
            ' enumerated. The same pattern clears each filter collection below.
            For Each trf As TransactionReportFilter In _transReport.DeviceFilters.ToList()
                _transReport.DeviceFilters.Remove(trf)
            Next

            For Each trf As TransactionReportFilter In _transReport.PeopleFilters.ToList()
                _transReport.PeopleFilters.Remove(trf)
            Next

            For Each trf As TransactionReportFilter In _transReport.SiteFilters.ToList()
                _transReport.SiteFilters.Remove(trf)
            Next

            For Each trf As TransactionReportFilter In _transReport.TransactionFilters.ToList()
                _transReport.TransactionFilters.Remove(trf)
            Next
            For Each trf As TransactionReportFilter In _transReport.PeopleFilters.ToList()
                _transReport.PeopleFilters.Remove(trf)
            Next
            For Each trf As TransactionReportFilter In _transReport.ScheduleFilters.ToList()
                _transReport.ScheduleFilters.Remove(trf)
            Next
            For Each trf As TransactionReportFilter In _transReport.IncludedCommonOptionalFields.ToList()
                _transReport.IncludedCommonOptionalFields.Remove(trf)
            Next

            ' In VB the array is declared by its upper bound, so (2) holds three formats. HH and H
            ' are 24-hour clock specifiers.
            Dim supportedDateFormats(2) As String
            supportedDateFormats(0) = "MM/dd/yyyy"
            supportedDateFormats(1) = "MM/dd/yyyy HH:mm:ss"
            supportedDateFormats(2) = "M/d/yyyy H:mm:ss"

            Try
                ' Use parse exact to enforce the format
                Date.ParseExact(Me.FromDateString, supportedDateFormats, New System.Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None)
                ' Exceptions other than ValidationException from the FromDate setter fall through
                ' to the outer Catch and are reported as a date-type error.
                Try
                    _transReport.FromDate = FromDate
                Catch vex As ValidationException
                    ' Add thrown validation exceptions 
                    results.Add("FromDateString", vex)
                End Try
            Catch ex As Exception
                ' Throw a validation exception on any exceptions
                results.Add("FromDateString", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("DataTypeDate")))
            End Try

            Try
                ' Any exception from the setter, not just ValidationException, is reported under
                ' RegionalTimeZone.
                _transReport.RegionalTimeZone = Me.RegionalTimeZone
            Catch ex1 As Exception
                results.Add("RegionalTimeZone", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("RegionalTimeZoneError")))
            End Try
            Try
                ' Use parse exact to enforce the format
                Date.ParseExact(Me.ToDateString, supportedDateFormats, New System.Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None)

                Try
                    ' The date check runs before this assignment, so a badly formatted
                    ' ToDateString never reaches the report.
                    _transReport.ToDate = ToDate
                Catch vex As ValidationException
                    ' Add thrown validation exceptions 
                    results.Add("ToDateString", vex)
                End Try
            Catch ex As Exception
                ' Throw a validation exception on any exceptions
                results.Add("ToDateString", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("DataTypeDate")))
            End Try

            _transReport.SelectedTimeOnly = Me.SelectedTimeOnly

            _transReport.IncludeReportSettings = Me.IncludeReportSettings
            _transReport.IncludeSite = Me.IncludeSiteReportColumn
            _transReport.IncludePanel = Me.IncludeACUReportColumn
            _transReport.IncludePerson = Me.IncludePersonReportColumn
            _transReport.IncludeCredential = Me.IncludeCredentialReportColumn

            Try
                _transReport.NumberOfDays = Me.LastNumberOfDays
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("LastNumberOfDaysText", vex)
            End Try

            Try
                _transReport.DateSettings = Me.DateSettings
            Catch vex1 As ValidationException
                ' Add thrown validation exceptions 
                results.Add("DateSettings", vex1)
            End Try

            Try
                ' Each call adds exactly one site filter, even when SelectedSiteID is Guid.Empty.
                _transReport.SiteFilters.Create(Me.SelectedSiteID, Enums.ReportFilterType.Site)
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("SelectedSiteID", vex)
            End Try

            Try
                ' Compares the selected count with the number of enum members. With N members and
                ' one unchecked, N-1 transaction filters are created; with all N checked, only the
                ' AllTransactions flag is set.
                If _transactionTypes.Count <> System.Enum.GetValues(GetType(Enums.TransactionType)).Length Then
                    For Each transactionType As Enums.TransactionType In Me.TransactionTypes()
                        _transReport.TransactionFilters.Create(transactionType)
                    Next
                Else
                    _transReport.AllTransactions = True
                End If
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("TransactionTypes", vex)
            End Try

            Try
                ' A ValidationException stops the loop at that ID. Filters already created stay on
                ' the report, and one error is recorded for the whole list. The same applies to
                ' each ID loop below.
                For Each deviceID As Guid In Me.PanelIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.Panel)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("PanelIDs", vex)
            End Try

            Try

                For Each deviceID As Guid In Me.DoorIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.Door)

                    ' Each selected door also adds its readers, found by matching Door_ID in the
                    ' DoorReaders table. This relies on Devices having loaded for the selected
                    ' site.
                    For Each doorReader As DataRow In Me.Devices.Tables("DoorReaders").Rows
                        If CType(doorReader("Door_ID"), Guid) = deviceID Then
                            Dim readerID As Guid = CType(doorReader("Reader_ID"), Guid)


                            ' Search check that the reader doesn't already exist!
                            If _transReport.DeviceFilters.ToList().FindIndex(Function(x) x.Filter_ID = readerID) = -1 Then
                                _transReport.DeviceFilters.Create(readerID, Enums.ReportFilterType.Reader)
                            End If

                        End If
                    Next
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("DoorIDs", vex)
            End Try

            Try
                For Each deviceID As Guid In Me.AuxiliaryOutputIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.AuxiliaryOutput)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("AuxiliaryOutputIDs", vex)
            End Try

            Try
                For Each deviceID As Guid In Me.InputIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.Input)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("InputIDs", vex)
            End Try

            Try
                For Each deviceID As Guid In Me.IOCBOutputIDs
                    ' IOCB outputs and inputs, the next block, both become filters of the single
                    ' IOCB filter type.
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.IOCB)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("IOCBOutputIDs", vex)
            End Try

            Try
                For Each deviceID As Guid In Me.IOCBInputIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.IOCB)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("IOCBInputIDs", vex)
            End Try

            Try
                For Each deviceID As Guid In Me.FloorIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.Floor)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("FloorIDs", vex)
            End Try

            Try
                For Each deviceID As Guid In Me.IntrusionPartitionIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.Partition)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("IntrusionPartitionIDs", vex)
            End Try

            Try
                For Each deviceID As Guid In Me.IntrusionZoneIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.Zone)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("IntrusionZoneIDs", vex)
            End Try
            Try
                For Each deviceID As Guid In Me.IntrusionAreaIDs
                    _transReport.DeviceFilters.Create(deviceID, Enums.ReportFilterType.Area)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("IntrusionAreaIDs", vex)
            End Try

            Try
                For Each scheduleID As Guid In Me.ScheduleIDs
                    _transReport.ScheduleFilters.Create(scheduleID, Enums.ReportFilterType.Schedule)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("ScheduleIDs", vex)
            End Try

            Try
                For Each personID As Guid In Me.PeopleIDs
                    _transReport.PeopleFilters.Create(personID, Enums.ReportFilterType.Person)
                Next
            Catch vex As ValidationException
                ' Add thrown validation exceptions 
                results.Add("PeopleIDs", vex)
            End Try

            Try
                ' Unlike the other blocks, this catches every exception and wraps its message, so
                ' any failure becomes a validation error for the optional fields.
                For Each optionalFieldID As Guid In Me.CommonOptionalFieldIDs
                    _transReport.IncludedCommonOptionalFields.Create(optionalFieldID, Enums.ReportFilterType.OptionalField)
                Next
            Catch ex As Exception
                results.Add("CommonOptionalFieldIDs", New ValidationException(ex.Message, ex))
            End Try

            ' Do server side validations, add them to the results
            Dim validationErrors As New List(Of ValvivioValidationError)
            ' Runs the report's own validation after all filters are built. Each error may name
            ' several properties and adds one entry per name.
            _transReport.Validate(validationErrors)
            For Each ex As ValvivioValidationError In validationErrors
                For Each prop As String In ex.PropertyNames
                    ' Dictionary.Add raises ArgumentException when a key is already present, so a
                    ' property name can only be added once in a call.
                    results.Add(prop, New ValidationException(ex.ErrorMessage))
                Next
            Next

        End If

        Return results
    End Function

    ''' <summary>
    ''' Sites visible to the current principal, sorted by name, or an empty list when there are
    ''' none.
    ''' </summary>
    Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
        Get

            Dim sites As WorkingSiteList = CType(HttpContext.Current.User, ValvivioPrincipal).Sites

            If sites IsNot Nothing AndAlso sites.Count > 0 Then
                Return sites.OrderBy(Function(s) s.Name)
            End If

            Return New List(Of Site)
        End Get
    End Property

    Private _panelIDs As New List(Of Guid)
    Public ReadOnly Property PanelIDs As List(Of Guid)
        Get
            Return _panelIDs
        End Get
    End Property

    ''' <summary>
    ''' Only cleared in Reset; no other member shown reads or fills it.
    ''' </summary>
    Private _selectedAcuIDs As New List(Of Guid)

    Private _panels As IEnumerable(Of DataRow) = Nothing
    Public ReadOnly Property Panels As IEnumerable(Of DataRow)
        Get
            ' Cached like Devices, so once built it is not rebuilt for a later site change.
            If _panels Is Nothing AndAlso SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                ' Casts each row to DataRow and projects it unchanged. The result is a deferred
                ' sequence over the table's rows.
                _panels = Me.Devices.Tables("Panel").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            End If
            Return _panels
        End Get
    End Property
    ''' <summary>
    ''' Unlike Panels, this and the lists below recompute the sequence on each read and return
    ''' Nothing when no site or device data exists.
    ''' </summary>
    Public ReadOnly Property AuxiliaryOutputs As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("AuxiliaryOutput").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property Doors As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("Door").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Inputs As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("Input").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property IOCBInputs As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                ' Inputs and outputs share the IOCB table and are split by its Type column
                ' compared with the IOCBType value.
                Return Me.Devices.Tables("IOCB").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).Where(Function(r) r.Item("Type") = Enums.IOCBType.Input).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property IOCBOutputs As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("IOCB").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).Where(Function(r) r.Item("Type") = Enums.IOCBType.Output).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property Floors As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("Floor").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property IntrusionPartitions As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("Partition").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property IntrusionZones As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("Zone").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property IntrusionAreas As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("Area").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public ReadOnly Property Schedules As IEnumerable(Of DataRow)
        Get
            If SelectedSite IsNot Nothing AndAlso Me.Devices IsNot Nothing Then
                Return Me.Devices.Tables("Schedule").Rows.Cast(Of Object).[Select](Function(r) CType(r, DataRow)).[Select](Function(r) r)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private _people As List(Of Person)

    Public ReadOnly Property People As IEnumerable(Of Person)
        Get
            ' An empty search result leaves _people as Nothing, so the next read searches again
            ' and still returns Nothing.
            If _people Is Nothing Then
                PersonSearch.GetPeople()
                If PersonSearch.People.Count > 0 Then
                    _people = New List(Of Person)(PersonSearch.People)
                End If
            End If

            Return _people
        End Get
    End Property

    Public ReadOnly Property CommonOptionalFields As IEnumerable(Of OptionalField)
        Get
            Return ApplicationSettings.CommonOptionalFields
        End Get
    End Property

    Private _regionalTZOptions As List(Of TimeZoneInfo)

    ''' <summary>
    ''' Built once per instance, so a time zone selected after the first read is not added to the
    ''' cached list.
    ''' </summary>
    Public ReadOnly Property RegionalTimeZoneOptions As IEnumerable(Of TimeZoneInfo)
        Get
            If _regionalTZOptions Is Nothing Then
                ' The system zone list is read once for each instance; a selected zone it lacks
                ' (on Mono the list can lack the local zone) is offered first.
                _regionalTZOptions = New List(Of TimeZoneInfo)(TimeZoneInfo.GetSystemTimeZones)
                If Not _regionalTZOptions.Any(Function(zone) zone.Id = SelectedRegionalTimeZone) Then _regionalTZOptions.Insert(0, RegionalTimeZone)
            End If
            Return _regionalTZOptions
        End Get
    End Property


    Private _peopleSearch As PeopleSearchViewModel
    ''' <summary>
    ''' Created on first read when nothing has been assigned, so People always has a search object
    ''' to query.
    ''' </summary>
    Public Property PersonSearch As PeopleSearchViewModel
        Get
            If _peopleSearch Is Nothing Then
                _peopleSearch = New PeopleSearchViewModel()
            End If
            Return _peopleSearch
        End Get
        Set(value As PeopleSearchViewModel)
            _peopleSearch = value
        End Set
    End Property

#Region " Report Parameters "

    ''' <summary>
    ''' Reset fills this with every TransactionType, and the form removes unchecked types from that
    ''' list.
    ''' </summary>
    Private _transactionTypes As New List(Of Enums.TransactionType)

    Public ReadOnly Property TransactionTypes As List(Of Enums.TransactionType)
        Get
            Return _transactionTypes
        End Get
    End Property

    Private _auxiliaryOutputIDs As New List(Of Guid)
    Public ReadOnly Property AuxiliaryOutputIDs As List(Of Guid)
        Get
            Return _auxiliaryOutputIDs
        End Get
    End Property

    Private _doorIDs As New List(Of Guid)
    Public ReadOnly Property DoorIDs As List(Of Guid)
        Get
            Return _doorIDs
        End Get
    End Property

    Private _inputIDs As New List(Of Guid)
    Public ReadOnly Property InputIDs As List(Of Guid)
        Get
            Return _inputIDs
        End Get
    End Property

    Private _iOCBInputIDs As New List(Of Guid)
    Public ReadOnly Property IOCBInputIDs As List(Of Guid)
        Get
            Return _iOCBInputIDs
        End Get
    End Property

    Private _iOCBOutputIDs As New List(Of Guid)
    Public ReadOnly Property IOCBOutputIDs As List(Of Guid)
        Get
            Return _iOCBOutputIDs
        End Get
    End Property

    Private _floorIDs As New List(Of Guid)
    Public ReadOnly Property FloorIDs As List(Of Guid)
        Get
            Return _floorIDs
        End Get
    End Property

    Private _intrusionPartitionIDs As New List(Of Guid)
    Public ReadOnly Property IntrusionPartitionIDs As List(Of Guid)
        Get
            Return _intrusionPartitionIDs
        End Get
    End Property

    Private _intrusionZoneIDs As New List(Of Guid)
    Public ReadOnly Property IntrusionZoneIDs As List(Of Guid)
        Get
            Return _intrusionZoneIDs
        End Get
    End Property

    Private _intrusionAreaIDs As New List(Of Guid)
    Public ReadOnly Property IntrusionAreaIDs As List(Of Guid)
        Get
            Return _intrusionAreaIDs
        End Get
    End Property

    Private _scheduleIDs As New List(Of Guid)
    Public ReadOnly Property ScheduleIDs As List(Of Guid)
        Get
            Return _scheduleIDs
        End Get
    End Property

    Private _peopleIDs As New List(Of Guid)
    Public ReadOnly Property PeopleIDs As List(Of Guid)
        Get
            Return _peopleIDs
        End Get
    End Property

    Private _commonOptionalFieldIDs As New List(Of Guid)
    ''' <summary>
    ''' Recreates the list if it has become Nothing, so callers and SelectedCommonOptionalFields
    ''' never get Nothing here.
    ''' </summary>
    Public ReadOnly Property CommonOptionalFieldIDs As List(Of Guid)
        Get
            If _commonOptionalFieldIDs Is Nothing Then
                _commonOptionalFieldIDs = New List(Of Guid)
            End If

            Return _commonOptionalFieldIDs
        End Get
    End Property

    Public ReadOnly Property SelectedCommonOptionalFields As IEnumerable(Of OptionalField)
        Get
            ' Deferred LINQ: the filter runs when the result is enumerated, using the ID list as
            ' it is at that moment.
            Return ApplicationSettings.CommonOptionalFields.Where(Function(opt) CommonOptionalFieldIDs.Contains(opt.ID))
        End Get
    End Property

    Private _rtz As TimeZoneInfo
    ''' <summary>
    ''' Falls back to the machine's local zone while none is set, so ApplyProperties always passes a
    ''' zone.
    ''' </summary>
    Public Property RegionalTimeZone As TimeZoneInfo
        Get
            If _rtz Is Nothing Then
                Return TimeZoneInfo.Local
            Else
                Return _rtz
            End If
        End Get
        Set(value As TimeZoneInfo)
            _rtz = value
            ' Assigning Nothing keeps the previous _rtzID, so SelectedRegionalTimeZone may still
            ' report the old ID after this property reverts to Local.
            If value IsNot Nothing Then
                _rtzID = value.Id
            End If
        End Set
    End Property

    Private _rtzID As String
    ''' <summary>
    ''' Bound from the form by zone ID. Reading it with nothing set returns the local zone's ID.
    ''' </summary>
    Public Property SelectedRegionalTimeZone As String
        Get
            If String.IsNullOrEmpty(_rtzID) Then
                Return TimeZoneInfo.Local.Id
            Else
                Return _rtzID
            End If
        End Get
        Set(value As String)
            ' Stored before lookup. FindSystemTimeZoneById throws TimeZoneNotFoundException for an
            ' unknown ID, leaving this ID stored while RegionalTimeZone keeps its old value.
            _rtzID = value
            If Not String.IsNullOrEmpty(value) Then
                Dim temp As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(value)
                If temp IsNot Nothing Then
                    RegionalTimeZone = temp
                End If
            Else
                ' An empty or null ID clears the zone, so RegionalTimeZone falls back to
                ' TimeZoneInfo.Local.
                RegionalTimeZone = Nothing
            End If
        End Set
    End Property
#End Region

End Class
