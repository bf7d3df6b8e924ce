' Backs the editing of one time zone that belongs to a site. It resolves the site from the current
' user's principal and the zone from that site's links, copies the zone's name and time periods
' into editable lists, and turns posted form strings back into changes on the zone. The site must
' be resolved before a zone can be found or assigned, so SiteID re-resolves a TimeZoneID set
' earlier, and InitializeTimeZoneProperties rebuilds the lists whenever a zone is chosen by ID, by
' a constructor or by RefreshFromSource. The Apply methods edit the TimeZone object in place and
' record each removed or replaced period's original start in the Deleted lists. The nested
' WebTimePeriod parses one posted start/end pair for ApplyEPlexTimePeriods.
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Web
Imports Valvivio


''' <summary>
''' _timeZone is the object every Apply method edits, so a zone must be selected before any of them
''' is called.
''' </summary>
Public Class TimeZoneSettingsBySiteViewModel
    'fields and properties
    Private _timeZone As TimeZone


    ''' <summary>
    ''' Falls through without a Return when no zone is set, so callers then get the enum's default
    ''' (zero) value.
    ''' </summary>
    Public ReadOnly Property ScheduleType As Valvivio.Enums.ScheduleTypes
        Get
            If _timeZone IsNot Nothing Then
                Return _timeZone.Type
            End If
        End Get
    End Property


    'Ensures that only one of the tabs on the schedule detail view is shown
    Private _selectedTab As String = "#schedule-details-tab"
    Public Property SelectedTab As String
        Get
            Return _selectedTab
        End Get
        Set(value As String)
            ' Any value outside _scheduleTabOptions, including Nothing or blank, falls back to the
            ' details tab, so the view has one known tab to show.
            If String.IsNullOrWhiteSpace(value) OrElse Not _scheduleTabOptions.Contains(value) Then
                _selectedTab = "#schedule-details-tab"
            Else
                _selectedTab = value
            End If
        End Set
    End Property

    Private _viewOnly As Boolean

    Public Property ViewOnly As Boolean
        Get
            Return _viewOnly
        End Get
        Set(value As Boolean)
            _viewOnly = value
        End Set
    End Property

    Private _performSave As Boolean = False

    Public Property PerformSave As Boolean
        Get
            ' Reading PerformSave while ViewOnly is set clears the stored flag for good, so
            ' setting ViewOnly back to False later does not restore an earlier True.
            If _viewOnly Then
                _performSave = False
            End If
            Return _performSave
        End Get
        Set(ByVal value As Boolean)
            _performSave = value
        End Set
    End Property
    Public Property TimeZone As TimeZone
        Get
            Return _timeZone
        End Get
        Set(value As TimeZone)
            ' A non-null zone must already be in Site.TimeZones, so Site has to be resolved
            ' through SiteID or a constructor before this setter is used; Nothing is accepted and
            ' clears the ID.
            If value IsNot Nothing AndAlso Not Site.TimeZones.Contains(value) Then
                Throw New ArgumentException("The time zone does not belong to the site")
            End If
            ' Unlike the TimeZoneID setter, this one neither reloads the zone nor rebuilds the
            ' period lists.
            _timeZone = value
            If _timeZone Is Nothing Then
                _timeZoneID = Guid.Empty
            Else
                _timeZoneID = value.ID
            End If
        End Set
    End Property

    Private _timeZoneID As Guid
    Public Property TimeZoneID As Guid
        Get
            Return _timeZoneID
        End Get
        Set(value As Guid)
            ' The raw ID is stored first so that SiteID can resolve it later when the site is not
            ' known yet; an empty ID or a missing site leaves _timeZone unchanged.
            _timeZoneID = value
            If Not Equals(value, Guid.Empty) AndAlso Site IsNot Nothing Then
                Dim tzlink = Site.TimeZones.FirstOrDefault(Function(x) Equals(x.TimeZone.ID, value))
                If tzlink IsNot Nothing Then
                    _timeZone = tzlink.TimeZone
                Else
                    _timeZone = Nothing
                End If
                ' InitializeTimeZoneProperties rewrites _timeZoneID from the resolved zone, so an
                ' ID that matches no link on the site ends up as Guid.Empty rather than the value
                ' just assigned.
                InitializeTimeZoneProperties()
            End If
        End Set
    End Property

    Private _site As Site
    Public ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    Private _siteID As Guid
    Public Property SiteID As Guid
        Get
            Return _siteID
        End Get
        Set(value As Guid)
            _siteID = value
            If Not Equals(value, Guid.Empty) Then
                ' Only sites of the current user's principal are searched, and an unknown ID
                ' leaves Site as Nothing. This needs a current HttpContext, and the cast fails
                ' if User is not a ValvivioPrincipal.
                _site = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(s) Object.Equals(s.ID, _siteID))
                ' With PerformSave set, the site's zone links are reloaded with Refresh(False)
                ' before the zone lookup below.
                If PerformSave AndAlso _site IsNot Nothing Then
                    _site.TimeZones.Refresh(False)
                End If
                ' Re-runs the TimeZoneID setter with the stored ID, which covers a TimeZoneID
                ' assigned before SiteID; a zone that is already resolved is kept as it is.
                If _timeZone Is Nothing Then
                    TimeZoneID = _timeZoneID
                End If
            Else
                ' Clearing the site leaves _timeZone and _timeZoneID as they were.
                _site = Nothing
            End If
        End Set
    End Property

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    'schedule day and holiday time periods
    Public Property TimeZoneTimePeriods As New List(Of TimePeriod)

    ''' <summary>
    ''' Original start times of periods removed or replaced in the zone.
    ''' InitializeTimeZoneProperties does not reset this list.
    ''' </summary>
    Public Property DeletedTimeZoneTimePeriods As New List(Of TimeSpan)

    ''' <summary>
    ''' One list of removed start times per holiday index, kept parallel to HolidayTimePeriods by
    ''' InitializeTimeZoneProperties and padded on demand by ApplyDeletedHolidayTimePeriods.
    ''' </summary>
    Public Property DeletedHolidayTimePeriods As New List(Of List(Of TimeSpan))
    ''' <summary>
    ''' Editable copy of the zone's holiday periods, one inner list per holiday; its count bounds
    ''' the holidayNumber that ApplyHolidayTimePeriods accepts.
    ''' </summary>
    Public Property HolidayTimePeriods As New List(Of List(Of TimePeriod))


    'Default off and Default holiday offs
    Public ReadOnly Property DefaultOffTimes As ObjectModel.ObservableCollection(Of TimePeriod)
        Get
            ' Returns the zone's own collection rather than a copy, so changes to it change the
            ' zone; Nothing when no zone is selected.
            If TimeZone Is Nothing Then
                Return Nothing
            Else
                Return TimeZone.DefaultOffTimes
            End If
        End Get
    End Property

    Public ReadOnly Property DefaultHolidayOffTimes As ObjectModel.ObservableCollection(Of TimePeriod)
        Get
            If TimeZone Is Nothing Then
                Return Nothing
            Else
                Return TimeZone.DefaultHolidayOffTimes
            End If
        End Get
    End Property

    ''' <summary>
    ''' ApplyDefaultOffTimes refills the four Added/Deleted lists, and they hold only the times that
    ''' actually changed the zone, not every proposed time.
    ''' </summary>
    Public ReadOnly Property AddedDefaultOffTimes As New List(Of TimeSpan)

    Public ReadOnly Property AddedHolidayOffTimes As New List(Of TimeSpan)

    Public ReadOnly Property DeletedDefaultOffTimes As New List(Of TimeSpan)

    Public ReadOnly Property DeletedHolidayOffTimes As New List(Of TimeSpan)

    ''' <summary>
    ''' Collects every ID ever assigned through ChangedIDs; neither the setter nor CleanUp removes
    ''' entries from it.
    ''' </summary>
    Private _timeZoneChangedIDs As New List(Of String)

    Public ReadOnly Property ChangedIDStrings As String
        Get
            Dim result As New StringBuilder
            ' Joins ChangedIDs with commas and no spaces, e.g. {"a","b","c"} gives "a,b,c"; a
            ' single item gets no comma, and Nothing or an empty array gives an empty string.
            If _changedIDs IsNot Nothing Then
                For i As Integer = 0 To _changedIDs.Length - 1
                    Dim tpIDString = _changedIDs(i)
                    result.Append(tpIDString)
                    If i < _changedIDs.Length - 1 Then
                        result.Append(",")
                    End If
                Next
            End If
            Return result.ToString
        End Get
    End Property

    Private _changedIDs As String()
    Friend Property ChangedIDs As String()
        Get
            Return _changedIDs
        End Get
        Set(value As String())
            ' Nothing is stored as an empty array, so ChangedIDs is never Nothing after an
            ' assignment; non-null arrays are also appended to _timeZoneChangedIDs.
            _changedIDs = value
            If _changedIDs IsNot Nothing Then
                For Each item In _changedIDs
                    _timeZoneChangedIDs.Add(item)
                Next
            Else
                _changedIDs = {}
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whitelist for SelectedTab. As a field initializer it is set before any constructor body or
    ''' property setter runs.
    ''' </summary>
    Private _scheduleTabOptions As String() = {"#schedule-details-tab", "#default-off-times-tab"}


    ''' <summary>
    ''' Leaves site and zone unset; they are filled in only through SiteID and TimeZoneID, and
    ''' SiteID then resolves any TimeZoneID assigned earlier.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Resolves the site from the current user's principal, which needs HttpContext.Current, and
    ''' the zone from that site's links. If either is not found, _timeZone stays Nothing and
    ''' _timeZoneID stays Guid.Empty, not tzID.
    ''' </summary>
    Public Sub New(tzID As Guid, siteID As Guid)
        _siteID = siteID
        _site = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(s) Equals(s.ID, siteID))
        If _site IsNot Nothing Then
            Dim tzlink = Site.TimeZones.FirstOrDefault(Function(x) Equals(x.TimeZone.ID, tzID))
            If tzlink IsNot Nothing Then
                _timeZone = tzlink.TimeZone
                If _timeZone IsNot Nothing Then
                    ' RejectChanges and Refresh(False) run before the zone is copied;
                    ' InitializeTimeZoneProperties calls them again for zones that are not new.
                    _timeZone.RejectChanges()
                    _timeZone.Refresh(False)
                End If
                InitializeTimeZoneProperties()
            End If
        End If
    End Sub

    ''' <summary>
    ''' site must not be Nothing. After the site's zone links are reloaded, tz is taken as given
    ''' with no membership check, unlike in the TimeZone setter.
    ''' </summary>
    Public Sub New(tz As TimeZone, site As Site)
        _siteID = site.ID
        _site = site
        _site.TimeZones.Refresh(False)
        _timeZone = tz
        InitializeTimeZoneProperties()
    End Sub

    ''' <summary>
    ''' Only the name is pushed to the zone. A ValidationException from the zone's Name setter is
    ''' returned under the key "Name" instead of thrown, so an empty dictionary means success; other
    ''' exceptions propagate. Requires a selected zone.
    ''' </summary>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
        Dim result As New Dictionary(Of String, ValidationException)
        Try
            _timeZone.Name = _name
        Catch ex As ValidationException
            result.Add("Name", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the view lists from the zone after Apply calls have edited it. Holiday lists are
    ''' reused by index, and lists beyond the zone's holiday count are left untouched, e.g. with 3
    ''' view lists and 2 zone holidays the third keeps its old content.
    ''' </summary>
    Public Sub ApplyTimeZoneTimePeriods()
        _timeZoneTimePeriods.Clear()
        For Each timePeriod In _timeZone.TimeZoneTimePeriods
            _timeZoneTimePeriods.Add(timePeriod)
        Next

        For i As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
            If _holidayTimePeriods.Count > i Then
                _holidayTimePeriods(i).Clear()
            Else
                _holidayTimePeriods.Add(New List(Of TimePeriod))
            End If
            For Each timePeriod In _timeZone.HolidayTimePeriods(i)
                _holidayTimePeriods(i).Add(timePeriod)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each entry is "days:hours:minutes:seconds", e.g. "2:8:30:0" is 2 days 08:30:00, matched
    ''' against period start times. The start is recorded as deleted even when no period matches;
    ''' entries without exactly four parts are skipped, and non-numeric parts make CInt throw.
    ''' </summary>
    Public Sub ApplyDeletedTimePeriods(proposedTimes As String())
        If proposedTimes IsNot Nothing Then
            For i = 0 To proposedTimes.Length - 1
                Dim value = proposedTimes(i)
                Dim arr = value.Split(":")
                If arr.Length = 4 Then
                    Dim start = New TimeSpan(CInt(arr(0)), CInt(arr(1)), CInt(arr(2)), CInt(arr(3)))
                    Dim tpForDeletion = (From tp In _timeZone.TimeZoneTimePeriods Where tp.StartTime = start).FirstOrDefault
                    If tpForDeletion IsNot Nothing Then
                        _timeZone.RemoveTimePeriod(tpForDeletion)
                    End If
                    _deletedTimeZoneTimePeriods.Add(start)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each start/end entry is "key~value". The key uses underscores (d_h_m_s) and is the existing
    ''' period's start; the value uses colons (d:h:m:s) and is the proposed time. Pairs are matched
    ''' by index and skipped unless both keys parse and are equal. TimeSpan(-1,0,0,0), minus one
    ''' day, marks any part that failed to parse.
    ''' </summary>
    Public Sub ApplyTimePeriods(timePeriodStarts As String(), timePeriodEnds As String())
        ' Only the view list is cleared and it is not refilled here; ApplyTimeZoneTimePeriods
        ' copies the zone's periods back into it.
        _timeZoneTimePeriods.Clear()
        If timePeriodStarts IsNot Nothing AndAlso timePeriodEnds IsNot Nothing Then
            For i As Integer = 0 To timePeriodStarts.Length
                If i < timePeriodEnds.Length Then
                    Dim startnc = timePeriodStarts(i).Split("~"c)
                    Dim endnc = timePeriodEnds(i).Split("~"c)
                    If startnc.Length >= 2 And endnc.Length >= 2 Then
                        Dim startkey As TimeSpan
                        Dim startArr = startnc(0).Split("_")
                        Dim endArr = endnc(0).Split("_")
                        If startArr.Length = 4 Then
                            startkey = New TimeSpan(CInt(startArr(0)), CInt(startArr(1)), CInt(startArr(2)), CInt(startArr(3)))
                        Else
                            startkey = New TimeSpan(-1, 0, 0, 0)
                        End If
                        Dim endkey As TimeSpan
                        If endArr.Length = 4 Then
                            endkey = New TimeSpan(CInt(endArr(0)), CInt(endArr(1)), CInt(endArr(2)), CInt(endArr(3)))
                        Else
                            endkey = New TimeSpan(-1, 0, 0, 0)
                        End If
                        If startkey = endkey AndAlso startkey <> New TimeSpan(-1, 0, 0, 0) Then
                            Dim start = startnc(1).Split(":")
                            Dim [end] = endnc(1).Split(":")
                            Dim startTS As TimeSpan
                            If start.Length = 4 Then
                                startTS = New TimeSpan(CInt(start(0)), CInt(start(1)), CInt(start(2)), CInt(start(3)))
                            Else
                                startTS = New TimeSpan(-1, 0, 0, 0)
                            End If
                            Dim endTS As TimeSpan
                            If [end].Length = 4 Then
                                endTS = New TimeSpan(CInt([end](0)), CInt([end](1)), CInt([end](2)), CInt([end](3)))
                            Else
                                endTS = New TimeSpan(-1, 0, 0, 0)
                            End If
                            ' Finds the zone period by its original start. E.g. key 1_8_0_0 with
                            ' values 1:9:0:0 and 1:17:0:0 replaces the period starting at 1 day
                            ' 08:00 with one from 1 day 09:00 to 17:00, and records 1 day 08:00 as
                            ' deleted.
                            Dim tp = (From x In _timeZone.TimeZoneTimePeriods Where x.StartTime = startkey).FirstOrDefault
                            If tp IsNot Nothing Then
                                ' An unparseable start value means the existing period is to be
                                ' deleted.
                                If startTS = New TimeSpan(-1, 0, 0, 0) Then
                                    _timeZone.RemoveTimePeriod(tp)
                                    _deletedTimeZoneTimePeriods.Add(startkey)
                                ElseIf tp.StartTime <> startTS OrElse tp.EndTime <> endTS Then
                                    _timeZone.RemoveTimePeriod(tp)
                                    _timeZone.AddTimePeriod(New TimePeriod(startTS.Days, startTS, endTS, endTS.Days))
                                    _deletedTimeZoneTimePeriods.Add(startkey)
                                End If
                            Else
                                ' A key with no zone period is a new row. Dropping it from the
                                ' deleted list undoes an earlier removal with the same start, e.g.
                                ' a period deleted and re-added in one pass.
                                If _deletedTimeZoneTimePeriods.Contains(startkey) Then
                                    _deletedTimeZoneTimePeriods.Remove(startkey)
                                End If
                                ' A new row whose start did not parse is ignored.
                                If startTS <> New TimeSpan(-1, 0, 0, 0) Then
                                    _timeZone.AddTimePeriod(New TimePeriod(startTS.Days, startTS, endTS, endTS.Days))
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works like ApplyTimePeriods, except that all added or edited periods end up sharing one time
    ''' of day. Each row becomes a WebTimePeriod, and rows with parse errors add their messages to
    ''' the returned list and change nothing. A default start and end (hours and minutes only, day
    ''' zero) is derived from the rows, then each queued add and update is moved onto its own day
    ''' with those defaults. An empty returned list means no row was rejected.
    ''' </summary>
    Public Function ApplyEPlexTimePeriods(timePeriodStarts As String(), timePeriodEnds As String()) As List(Of String)
        Dim eplexErrors = New List(Of String)
        _timeZoneTimePeriods.Clear()
        ' TimeSpan(-1,0,0,0,0) means the default is not set yet; each rule below either fills it
        ' or overrides it.
        Dim defaultStartTS = New TimeSpan(-1, 0, 0, 0, 0)
        Dim defaultEndTS = New TimeSpan(-1, 0, 0, 0, 0)
        Dim userChangedDefaults As Boolean = False
        Dim tpsToBeAdded = New List(Of WebTimePeriod)
        Dim tpsToBeUpdated = New List(Of WebTimePeriod)
        If timePeriodStarts IsNot Nothing AndAlso timePeriodEnds IsNot Nothing Then
            'create a webTimePeriod for each start and end value
            For i As Integer = 0 To timePeriodStarts.Length
                If i < timePeriodEnds.Length Then
                    Dim webTP = New WebTimePeriod(timePeriodStarts(i), timePeriodEnds(i), _timeZone)

                    'identify the type of operation the webTimePeriod will contain
                    If webTP.Errors.Count = 0 Then
                        ' Deletion rows only record their start key here; the zone is changed
                        ' after the loop.
                        If webTP.MarkedForDelete Then
                            If Not _deletedTimeZoneTimePeriods.Contains(webTP.StartKey) Then
                                _deletedTimeZoneTimePeriods.Add(webTP.StartKey)
                            End If
                        ElseIf webTP.HasCorrespondingExistingTimePeriod Then
                            If webTP.StartTS = New TimeSpan(-1, 0, 0, 0, 0) Then 'is deleted
                                _deletedTimeZoneTimePeriods.Add(webTP.StartKey)
                            ElseIf webTP.HasChangedParameters Then 'is an edit
                                ' Two edits with the same start key merge into the first, and only
                                ' the later end time is kept.
                                Dim updTp = tpsToBeUpdated.FirstOrDefault(Function(x) x.StartKey = webTP.StartKey)
                                If updTp IsNot Nothing Then
                                    updTp.EndTS = webTP.EndTS
                                Else
                                    _deletedTimeZoneTimePeriods.Add(webTP.StartKey)
                                    tpsToBeUpdated.Add(webTP)
                                End If
                                'if there is no active default off time (is assigned to -1,0,0,0) or the current tp's start or end time are different to the original values,
                                If webTP.UserChanged OrElse defaultStartTS = New TimeSpan(-1, 0, 0, 0, 0) Or defaultEndTS = New TimeSpan(-1, 0, 0, 0, 0) Then
                                    'set the current start and end as the default off start and end time
                                    If defaultStartTS = New TimeSpan(-1, 0, 0, 0, 0) Or webTP.StartTS <> webTP.OriginalStartTime Then
                                        ' Only hours and minutes are kept, so a row at 3 days
                                        ' 07:45:30 gives a default of 07:45. An unset default
                                        ' takes the first edited row, and later rows override it
                                        ' only where they differ from their original times.
                                        defaultStartTS = New TimeSpan(0, webTP.StartTS.Hours, webTP.StartTS.Minutes, 0)
                                    End If
                                    If defaultEndTS = New TimeSpan(-1, 0, 0, 0, 0) Or webTP.EndTS <> webTP.OriginalEndTime Then
                                        defaultEndTS = New TimeSpan(0, webTP.EndTS.Hours, webTP.EndTS.Minutes, 0)
                                    End If
                                    ' Once defaults come from a user edit, every period still in
                                    ' the zone is recorded as deleted after the loop, and new rows
                                    ' on days without a period can be accepted.
                                    If webTP.UserChanged Then
                                        userChangedDefaults = True
                                    End If
                                End If
                            Else
                                ' An unchanged existing row only seeds defaults that are still
                                ' unset.
                                If defaultStartTS = New TimeSpan(-1, 0, 0, 0) Then
                                    defaultStartTS = New TimeSpan(0, webTP.StartTS.Hours, webTP.StartTS.Minutes, 0)
                                End If
                                If defaultEndTS = New TimeSpan(-1, 0, 0, 0) Then
                                    defaultEndTS = New TimeSpan(0, webTP.EndTS.Hours, webTP.EndTS.Minutes, 0)
                                End If
                            End If
                        ElseIf Not webTP.MarkedForDelete Then
                            ' A new start key cancels an earlier deletion of the same key.
                            If _deletedTimeZoneTimePeriods.Contains(webTP.StartKey) Then
                                _deletedTimeZoneTimePeriods.Remove(webTP.StartKey)
                            End If
                            'if a new time period is of the same day as any existing but has not been modified by the user
                            If (userChangedDefaults OrElse (From tp In _timeZone.TimeZoneTimePeriods Where tp.Day = webTP.TimePeriod.Day).FirstOrDefault IsNot Nothing) AndAlso _timeZone.CheckTimePeriodOverlap(webTP.TimePeriod, -1) <> 0 Then
                                'set the defaultON times if the tp has been added or updated by the user
                                If Not webTP.UserAdded And webTP.UserChanged Then
                                    ' A new row is accepted only when CheckTimePeriodOverlap
                                    ' returns non-zero and either defaults were changed or the
                                    ' zone already has a period on that day. A row that is
                                    ' user-changed but not user-added replaces both defaults
                                    ' outright.
                                    defaultStartTS = New TimeSpan(0, webTP.StartTS.Hours, webTP.StartTS.Minutes, 0)
                                    defaultEndTS = New TimeSpan(0, webTP.EndTS.Hours, webTP.EndTS.Minutes, 0)
                                    userChangedDefaults = True
                                    'if a time periods start time is before the determined default on start time set this start time to be the default on start time
                                ElseIf webTP.UserAdded Then
                                    ' Compares times of day by subtracting the key's days from the
                                    ' start, so a user-added row can only widen the defaults, e.g.
                                    ' defaults 09:00–17:00 and a row from 1 day 08:30 to 18:00
                                    ' give 08:30–18:00.
                                    If defaultStartTS = New TimeSpan(-1, 0, 0, 0) Or webTP.TimePeriod.StartTime.Subtract(New TimeSpan(webTP.StartKey.Days, 0, 0, 0)) < defaultStartTS Then
                                        defaultStartTS = New TimeSpan(0, webTP.StartTS.Hours, webTP.StartTS.Minutes, 0)
                                        userChangedDefaults = True
                                    End If
                                    If defaultEndTS = New TimeSpan(-1, 0, 0, 0) Or webTP.TimePeriod.EndTime.Subtract(New TimeSpan(webTP.TimePeriod.EndTime.Days, 0, 0, 0)) > defaultEndTS Then
                                        defaultEndTS = New TimeSpan(0, webTP.EndTS.Hours, webTP.EndTS.Minutes, 0)
                                        userChangedDefaults = True
                                    End If
                                    'otherwise if the defaultStartTime is still an unpopulated time period assign the time from the overwritten default off time
                                ElseIf Not userChangedDefaults Then
                                    ' Rows that are neither user-added nor user-changed only seed
                                    ' defaults that are still unset, and only while no user change
                                    ' has set them.
                                    If defaultStartTS = New TimeSpan(-1, 0, 0, 0) Then
                                        defaultStartTS = New TimeSpan(0, webTP.StartTS.Hours, webTP.StartTS.Minutes, 0)
                                        userChangedDefaults = True
                                    End If
                                    If defaultEndTS = New TimeSpan(-1, 0, 0, 0) Then
                                        defaultEndTS = New TimeSpan(0, webTP.EndTS.Hours, webTP.EndTS.Minutes, 0)
                                        userChangedDefaults = True
                                    End If
                                End If
                                ' Rows sharing a start key collapse into one add that keeps the
                                ' later end.
                                Dim updTp = tpsToBeAdded.FirstOrDefault(Function(x) x.StartKey = webTP.StartKey)
                                If updTp Is Nothing Then
                                    tpsToBeAdded.Add(webTP)
                                Else
                                    updTp.EndTS = webTP.EndTS
                                End If
                                'if a new time period is of the same day as any existing time period and has not been modified by the user
                            Else
                                ' Otherwise the row is rejected with the EPlexSchedules1TPperday
                                ' resource text and nothing is queued.
                                eplexErrors.Add(Global.AuroraWeb.HtmlHelpers.AuroraWebExtensions.RetrieveResource("EPlexSchedules1TPperday"))
                            End If
                        End If
                    Else
                        ' A row with parse errors is not queued; all of its messages are passed
                        ' on.
                        For Each item In webTP.Errors
                            eplexErrors.Add(item)
                        Next
                    End If
                End If
            Next

            'remove time periods new tp or time period updates from the time zone and add any time periods marked for deletion
            For Each tp In _deletedTimeZoneTimePeriods
                ' Seconds are dropped from each deleted key before it is matched against zone
                ' starts; deleted keys with no matching period are ignored.
                Dim oldTP = (From x In _timeZone.TimeZoneTimePeriods Where x.StartTime = New TimeSpan(tp.Days, tp.Hours, tp.Minutes, 0)).FirstOrDefault
                If oldTP IsNot Nothing Then
                    _timeZone.RemoveTimePeriod(oldTP)
                End If
            Next


            ' After a default change, every period still in the zone is added to the deleted list
            ' without being removed from the zone, on top of the keys removed above.
            If userChangedDefaults Then
                For Each tp In _timeZone.TimeZoneTimePeriods
                    If Not _deletedTimeZoneTimePeriods.Contains(tp.StartTime) Then
                        _deletedTimeZoneTimePeriods.Add(tp.StartTime)
                    End If
                Next
            End If

            For Each webTp In tpsToBeAdded
                ' Queued adds and updates take the derived defaults on their own day, e.g. a
                ' default of 08:30–18:00 and Day 3 give 3 days 08:30 to 3 days 18:00. Adds are
                ' applied before updates. A default still unset has zero hours and minutes here,
                ' so it yields 00:00.
                webTp.TimePeriod.StartTime = New TimeSpan(webTp.TimePeriod.Day, defaultStartTS.Hours, defaultStartTS.Minutes, 0)
                webTp.TimePeriod.EndTime = New TimeSpan(webTp.TimePeriod.Day, defaultEndTS.Hours, defaultEndTS.Minutes, 0)
                _timeZone.AddTimePeriod(webTp.TimePeriod, True, True)
            Next
            For Each webTp In tpsToBeUpdated
                webTp.TimePeriod.StartTime = New TimeSpan(webTp.TimePeriod.Day, defaultStartTS.Hours, defaultStartTS.Minutes, 0)
                webTp.TimePeriod.EndTime = New TimeSpan(webTp.TimePeriod.Day, defaultEndTS.Hours, defaultEndTS.Minutes, 0)
                _timeZone.AddTimePeriod(webTp.TimePeriod, True, True)
            Next
            ' The view list is rebuilt from the zone so that it reflects the removals and
            ' additions; when either input array is Nothing it stays empty.
            _timeZoneTimePeriods.Clear()
            For Each tp In _timeZone.TimeZoneTimePeriods
                _timeZoneTimePeriods.Add(tp)
            Next
        End If
        Return eplexErrors
    End Function

    ''' <summary>
    ''' Applies one quick-pick selection plus lists of added and deleted times to the zone's default
    ''' and holiday off-time collections. Validation problems go into the result under the empty key
    ''' but do not stop the changes from being applied. Times are TimeSpans of days, hours and
    ''' minutes, and an existing entry is matched by its EndTime. Requires a selected zone.
    ''' </summary>
    Public Function ApplyDefaultOffTimes(proposedDefaultOffDays As Integer, proposedDefaultOffTimeHour As Integer, proposedDefaultOffTimeMinute As Integer, proposedAddedTimes As String(), proposedDeletedTimes As String(),
                                         proposedAddedHolidayTimes As String(), proposedDeletedHolidayTimes As String()) As Dictionary(Of String, ValidationException)
        Dim result As New Dictionary(Of String, ValidationException)

        Dim deletedDefaultOffTimes As New ObjectModel.ObservableCollection(Of TimeSpan)
        Dim addedDefaultOffTimes As New ObjectModel.ObservableCollection(Of TimeSpan)
        Dim addedDefaultHolidayOffTimes As New ObjectModel.ObservableCollection(Of TimeSpan)
        Dim deletedDefaultHolidayOffTimes As New ObjectModel.ObservableCollection(Of TimeSpan)

        'handle adding default off times
        If proposedDefaultOffDays < 0 Then
            ' A negative selector with a time set is an error; a negative selector with no time
            ' simply selects nothing.
            If proposedDefaultOffTimeHour > 0 OrElse proposedDefaultOffTimeMinute > 0 Then
                result.Add("", New ValidationException(Global.AuroraWeb.HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedDefaultOffDays")))
            End If
        End If
        If proposedDefaultOffDays > 0 Then
            ' A positive selector with 00:00 is an error and adds nothing; selector 0 with 00:00
            ' passes silently and also adds nothing.
            If proposedDefaultOffTimeHour = 0 AndAlso proposedDefaultOffTimeMinute = 0 Then
                result.Add("", New ValidationException(Global.AuroraWeb.HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedDefaultOffTime")))
            End If
        End If
        If proposedDefaultOffDays >= 0 Then
            If proposedDefaultOffTimeHour > 0 OrElse proposedDefaultOffTimeMinute > 0 Then
                ' Selector 0–6 adds a single day offset, 7–9 holiday offsets 0–2, 10 day offsets
                ' 1–5, 11 offsets 0–6, and 12 offsets 0–6 plus holiday offsets 0–2; anything above
                ' 12 adds nothing. E.g. selector 8 at 22:15 adds a holiday time of 1 day 22:15.
                Select Case proposedDefaultOffDays
                    Case 0 To 6
                        'if this timespan is a daily off time load it into the correct dictionary
                        Dim tp As New TimeSpan(proposedDefaultOffDays, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                        If Not addedDefaultOffTimes.Contains(tp) Then
                            addedDefaultOffTimes.Add(tp)
                        End If
                    Case 7
                        Dim tp As New TimeSpan(0, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                        If Not addedDefaultHolidayOffTimes.Contains(tp) Then
                            addedDefaultHolidayOffTimes.Add(tp)
                        End If
                    Case 8
                        Dim tp As New TimeSpan(1, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                        If Not addedDefaultHolidayOffTimes.Contains(tp) Then
                            addedDefaultHolidayOffTimes.Add(tp)
                        End If
                    Case 9
                        Dim tp As New TimeSpan(2, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                        If Not addedDefaultHolidayOffTimes.Contains(tp) Then
                            addedDefaultHolidayOffTimes.Add(tp)
                        End If
                    Case 10
                        For i As Integer = 1 To 5
                            Dim tp As New TimeSpan(i, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                            If Not addedDefaultOffTimes.Contains(tp) Then
                                addedDefaultOffTimes.Add(tp)
                            End If
                        Next
                    Case 11
                        For i As Integer = 0 To 6
                            Dim tp As New TimeSpan(i, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                            If Not addedDefaultOffTimes.Contains(tp) Then
                                addedDefaultOffTimes.Add(tp)
                            End If
                        Next
                    Case 12
                        For i As Integer = 0 To 6
                            Dim tp As New TimeSpan(i, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                            If Not addedDefaultOffTimes.Contains(tp) Then
                                addedDefaultOffTimes.Add(tp)
                            End If
                        Next

                        For i As Integer = 0 To 2
                            Dim tp As New TimeSpan(i, proposedDefaultOffTimeHour, proposedDefaultOffTimeMinute, 0)
                            If Not addedDefaultHolidayOffTimes.Contains(tp) Then
                                addedDefaultHolidayOffTimes.Add(tp)
                            End If
                        Next
                End Select
            End If
        End If
        'populate the dictionary with deleted defaultOff times proposed by the user
        If proposedDeletedTimes IsNot Nothing Then
            ' Entries are "d:h:m:x": the fourth part must be present but is ignored, and seconds
            ' are always zero. A deletion is dropped if the same time is among the adds collected
            ' so far, and a second deletion of the same time cancels the first.
            For i As Integer = 0 To proposedDeletedTimes.Length - 1
                Dim value = proposedDeletedTimes(i)
                Dim strArr() As String = value.Split(":")
                If strArr.Length = 4 Then
                    Dim deletedTime As New TimeSpan(CInt(strArr(0)), CInt(strArr(1)), CInt(strArr(2)), 0)
                    If Not addedDefaultOffTimes.Contains(deletedTime) AndAlso Not deletedDefaultOffTimes.Contains(deletedTime) Then
                        deletedDefaultOffTimes.Add(deletedTime)
                    Else
                        If deletedDefaultOffTimes.Contains(deletedTime) Then
                            deletedDefaultOffTimes.Remove(deletedTime)
                        End If
                    End If
                End If
            Next
        End If

        'Populate the dictionary with added  defaultOff times proposed by the user
        If proposedAddedTimes IsNot Nothing Then
            ' Added strings are handled after deletions, so a time that is both added and deleted
            ' in one post stays deleted and is not added.
            For i As Integer = 0 To proposedAddedTimes.Length - 1
                Dim value = proposedAddedTimes(i)
                Dim strArr() As String = value.Split(":")
                If strArr.Length = 4 Then
                    Dim addedTime As New TimeSpan(CInt(strArr(0)), CInt(strArr(1)), CInt(strArr(2)), 0)
                    If Not deletedDefaultOffTimes.Contains(addedTime) AndAlso Not addedDefaultOffTimes.Contains(addedTime) Then
                        addedDefaultOffTimes.Add(addedTime)
                    End If
                End If
            Next
        End If
        'Populate the dictionary with deleted defaultHolidayOffTimes added by the user. Only called if it is run on the client side
        If proposedDeletedHolidayTimes IsNot Nothing Then
            For i As Integer = 0 To proposedDeletedHolidayTimes.Length - 1
                Dim value = proposedDeletedHolidayTimes(i)
                Dim strArr() As String = value.Split(":")
                If strArr.Length = 4 Then
                    Dim deletedTime As New TimeSpan(CInt(strArr(0)), CInt(strArr(1)), CInt(strArr(2)), 0)
                    ' Holiday deletions follow the same cancel rule as daily deletions.
                    If Not deletedDefaultHolidayOffTimes.Contains(deletedTime) AndAlso Not addedDefaultHolidayOffTimes.Contains(deletedTime) Then
                        deletedDefaultHolidayOffTimes.Add(deletedTime)
                    Else
                        If deletedDefaultHolidayOffTimes.Contains(deletedTime) Then
                            deletedDefaultHolidayOffTimes.Remove(deletedTime)
                        End If
                    End If
                End If
            Next
        End If
        'Populate the dictionary with added defaultHolidayOffTimes just added by the user. Only called if it is run on the client side
        If proposedAddedHolidayTimes IsNot Nothing Then
            For i As Integer = 0 To proposedAddedHolidayTimes.Length - 1
                Dim value = proposedAddedHolidayTimes(i)
                Dim strArr() As String = value.Split(":")
                If strArr.Length = 4 Then
                    Dim addedTime As New TimeSpan(CInt(strArr(0)), CInt(strArr(1)), CInt(strArr(2)), 0)
                    If Not addedDefaultHolidayOffTimes.Contains(addedTime) AndAlso Not deletedDefaultHolidayOffTimes.Contains(addedTime) Then
                        addedDefaultHolidayOffTimes.Add(addedTime)
                    End If
                End If
            Next
        End If
        ' The public change lists are cleared here, so they describe only this call.
        Me.DeletedDefaultOffTimes.Clear()
        Me.AddedDefaultOffTimes.Clear()
        Me.AddedHolidayOffTimes.Clear()
        Me.DeletedHolidayOffTimes.Clear()
        'remove default off dates or times that are contained in the deletedDefaultOffTimes lists
        For Each item In deletedDefaultOffTimes
            Dim timeItem = item
            ' A deletion counts only when the zone has an off time whose EndTime equals it;
            ' unknown times are skipped and not recorded.
            Dim timePeriod = (From ex In TimeZone.DefaultOffTimes Where ex.EndTime = timeItem).FirstOrDefault
            If timePeriod IsNot Nothing Then
                TimeZone.RemoveDefaultOffTime(item.Days, item)
                Me.DeletedDefaultOffTimes.Add(item)
            End If
        Next
        'create the time periods for the addedDefaultOffTimes and add them to the TimeZone.DefaultOffTimes collection
        For Each item In addedDefaultOffTimes
            Dim timeItem = item
            Dim timePeriod = (From ex In TimeZone.DefaultOffTimes Where ex.EndTime = timeItem).FirstOrDefault
            ' Adds skip times the zone already has, so posting the current set again changes
            ' nothing.
            If timePeriod Is Nothing Then
                TimeZone.AddDefaultOffTime(item.Days, item)
                Me.AddedDefaultOffTimes.Add(item)
            End If
        Next
        'remove default holiday off times that are contained in the deletedDefaultHolidayOffTimes list
        For Each item In deletedDefaultHolidayOffTimes
            Dim timeItem = item
            Dim timePeriod = (From ex In TimeZone.DefaultHolidayOffTimes Where ex.EndTime = timeItem).FirstOrDefault
            If timePeriod IsNot Nothing Then
                TimeZone.RemoveDefaultHolidayOffTime(item.Days, item)
                DeletedHolidayOffTimes.Add(item)
            End If
        Next
        'create the time periods for the default HolidayOfftimes and add them to the TimeZone.DefaultHolidayOffTimes collection
        For Each item In addedDefaultHolidayOffTimes
            Dim timeItem = item
            Dim timePeriod = (From ex In TimeZone.DefaultHolidayOffTimes Where ex.EndTime = timeItem).FirstOrDefault
            If timePeriod Is Nothing Then
                ' Holiday adds pass Days + 1 as the first argument, while removals pass Days; e.g.
                ' a holiday time of 1 day 22:15 is added with 2 and removed with 1.
                TimeZone.AddDefaultHolidayOffTime(item.Days + 1, item)
                AddedHolidayOffTimes.Add(item)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Parses and records like ApplyDeletedTimePeriods, but for one holiday. An index at or beyond
    ''' the zone's holiday count is ignored entirely. Otherwise the deleted lists are first padded
    ''' with empty lists up to holidayIndex, e.g. index 2 with one existing list adds two.
    ''' </summary>
    Public Sub ApplyDeletedHolidayTimePeriods(holidayIndex As Integer, proposedTimes As String())
        If holidayIndex < _timeZone.HolidayTimePeriods.Count Then
            If holidayIndex >= _deletedHolidayTimePeriods.Count Then
                For i As Integer = _deletedHolidayTimePeriods.Count To holidayIndex
                    _deletedHolidayTimePeriods.Add(New List(Of TimeSpan))
                Next
            End If
            If proposedTimes IsNot Nothing Then
                For i = 0 To proposedTimes.Length - 1
                    Dim value = proposedTimes(i)
                    Dim arr = value.Split(":")
                    If arr.Length = 4 Then
                        Dim start = New TimeSpan(CInt(arr(0)), CInt(arr(1)), CInt(arr(2)), CInt(arr(3)))
                        Dim tpForDeletion = (From tp In _timeZone.HolidayTimePeriods(holidayIndex) Where tp.StartTime = start).FirstOrDefault
                        If tpForDeletion IsNot Nothing Then
                            _timeZone.RemoveHolidayTimePeriod(tpForDeletion)
                        End If
                        _deletedHolidayTimePeriods(holidayIndex).Add(start)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holiday counterpart of ApplyTimePeriods, using the same key~value format. holidayNumber is
    ''' checked against the view's holiday lists, not the zone's. _deletedHolidayTimePeriods must
    ''' already hold a list at that index, which InitializeTimeZoneProperties provides.
    ''' </summary>
    Public Sub ApplyHolidayTimePeriods(holidayNumber As Integer, timePeriodStarts As String(), timePeriodEnds As String())
        If holidayNumber < 0 OrElse holidayNumber > _holidayTimePeriods.Count - 1 Then
            Throw New ArgumentOutOfRangeException("holidayNumber", holidayNumber, "Holiday number is out of range")
        End If
        ' Only this holiday's view list is cleared; ApplyTimeZoneTimePeriods refills it from the
        ' zone.
        _holidayTimePeriods(holidayNumber).Clear()
        If timePeriodStarts IsNot Nothing AndAlso timePeriodEnds IsNot Nothing Then
            For i As Integer = 0 To timePeriodStarts.Length
                If i < timePeriodEnds.Length Then
                    Dim startnc = timePeriodStarts(i).Split("~"c)
                    Dim endnc = timePeriodEnds(i).Split("~"c)
                    Dim startkey As TimeSpan
                    Dim startArr = startnc(0).Split("_")
                    Dim endArr = endnc(0).Split("_")
                    If startArr.Length = 4 Then
                        startkey = New TimeSpan(CInt(startArr(0)), CInt(startArr(1)), CInt(startArr(2)), CInt(startArr(3)))
                    Else
                        startkey = New TimeSpan(-1, 0, 0, 0)
                    End If
                    Dim endkey As TimeSpan
                    If endArr.Length = 4 Then
                        endkey = New TimeSpan(CInt(endArr(0)), CInt(endArr(1)), CInt(endArr(2)), CInt(endArr(3)))
                    Else
                        endkey = New TimeSpan(-1, 0, 0, 0)
                    End If
                    If startkey = endkey AndAlso startkey <> New TimeSpan(-1, 0, 0, 0) Then
                        Dim start = startnc(1).Split(":")
                        Dim [end] = endnc(1).Split(":")
                        Dim startTS As TimeSpan
                        If start.Length = 4 Then
                            startTS = New TimeSpan(CInt(start(0)), CInt(start(1)), CInt(start(2)), CInt(start(3)))
                        Else
                            startTS = New TimeSpan(-1, 0, 0, 0)
                        End If
                        Dim endTS As TimeSpan
                        If [end].Length = 4 Then
                            endTS = New TimeSpan(CInt([end](0)), CInt([end](1)), CInt([end](2)), CInt([end](3)))
                        Else
                            endTS = New TimeSpan(-1, 0, 0, 0)
                        End If
                        Dim tp = (From x In _timeZone.HolidayTimePeriods(holidayNumber) Where x.StartTime = startkey).FirstOrDefault
                        If tp IsNot Nothing Then
                            If startTS = New TimeSpan(-1, 0, 0, 0) Then
                                _timeZone.RemoveHolidayTimePeriod(tp)
                                _deletedHolidayTimePeriods(holidayNumber).Add(startkey)
                            ElseIf tp.StartTime <> startTS OrElse tp.EndTime <> endTS Then
                                ' A replacement is removed and re-added under the same holiday
                                ' index, and the old start is recorded for that holiday.
                                _timeZone.RemoveHolidayTimePeriod(tp)
                                _timeZone.AddHolidayTimePeriod(New TimePeriod(startTS.Days, startTS, endTS, endTS.Days), holidayNumber)
                                _deletedHolidayTimePeriods(holidayNumber).Add(startkey)
                            End If
                        Else
                            ' A new key cancels an earlier deletion of the same start for this
                            ' holiday.
                            If _deletedHolidayTimePeriods(holidayNumber).Contains(startkey) Then
                                _deletedHolidayTimePeriods(holidayNumber).Remove(startkey)
                            End If
                            If startTS <> New TimeSpan(-1, 0, 0, 0) Then
                                _timeZone.AddHolidayTimePeriod(New TimePeriod(startTS.Days, startTS, endTS, endTS.Days), holidayNumber)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resets view state from _timeZone: name, ID, period copies and one empty deleted list per
    ''' holiday. For zones that are not new, RejectChanges and Refresh(False) run before anything is
    ''' copied. _deletedTimeZoneTimePeriods and the default off-time change lists are not reset
    ''' here.
    ''' </summary>
    Private Sub InitializeTimeZoneProperties()
        _name = ""
        _timeZoneTimePeriods.Clear()
        _holidayTimePeriods.Clear()
        _deletedHolidayTimePeriods.Clear()
        _deletedHolidayTimePeriods.Clear()
        ' With no zone the ID ends as Guid.Empty, which is how an unresolved TimeZoneID gets
        ' cleared.
        _timeZoneID = Guid.Empty

        If _timeZone IsNot Nothing Then
            _name = _timeZone.Name
            _timeZoneID = _timeZone.ID
            If _timeZone IsNot Nothing AndAlso Not _timeZone.IsNew Then
                _timeZone.RejectChanges()
                _timeZone.Refresh(False)
            End If
            _name = _timeZone.Name
            For Each timePeriod In _timeZone.TimeZoneTimePeriods
                _timeZoneTimePeriods.Add(timePeriod)
            Next
            ' The inner lists are new List objects holding the same TimePeriod items, so adding to
            ' or clearing them leaves the zone's lists alone; each gets an empty deleted list at
            ' the same index.
            For Each list In _timeZone.HolidayTimePeriods
                Dim newlist = New List(Of TimePeriod)
                For Each item In list
                    newlist.Add(item)
                Next
                _holidayTimePeriods.Add(newlist)
                _deletedHolidayTimePeriods.Add(New List(Of TimeSpan))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Re-resolves the zone from the site by the stored _timeZoneID and reloads it. Does nothing
    ''' without a site; a zone no longer linked to the site leaves _timeZone Nothing and the ID
    ''' Empty.
    ''' </summary>
    Public Sub RefreshFromSource()
        If _site IsNot Nothing Then
            Dim tz = _site.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.TimeZone.ID, _timeZoneID))
            If tz IsNot Nothing Then
                _timeZone = tz.TimeZone
            Else
                _timeZone = Nothing
            End If
            If _timeZone IsNot Nothing Then
                _timeZone.Refresh(False)
            End If
            InitializeTimeZoneProperties()
        End If
    End Sub

    ''' <summary>
    ''' Empties ChangedIDs directly and bypasses the setter, so _timeZoneChangedIDs keeps its
    ''' entries.
    ''' </summary>
    Public Sub CleanUp()
        _changedIDs = {}
    End Sub

    ''' <summary>
    ''' Parsed form of one posted start/end pair for ApplyEPlexTimePeriods, with flags that tell the
    ''' caller what kind of change the row is. Fields that could not be parsed keep the sentinel
    ''' TimeSpan(-1,0,0,0,0).
    ''' </summary>
    Private Class WebTimePeriod
        Private _startKeyParts As String()
        Private _endKeyParts As String()
        Private _origStartTs As New TimeSpan(-1, 0, 0, 0, 0)
        Private _origEndTs As New TimeSpan(-1, 0, 0, 0, 0)
        Private _startKey As New TimeSpan(-1, 0, 0, 0, 0)
        Private _endKey As New TimeSpan(-1, 0, 0, 0, 0)
        Private _userAddedBlock As Boolean
        Private _startTs As TimeSpan
        Private _endTs As TimeSpan
        Private _tp As TimePeriod
        Private _hasCorrespondingExistingTimePeriod As Boolean
        Private _hasChangedParameters As Boolean
        Private _markForDeletion As Boolean
        Private _userChanged As Boolean
        Private _errors As New List(Of String)

        Public ReadOnly Property TimePeriod As TimePeriod
            Get
                Return _tp
            End Get
        End Property

        Public ReadOnly Property HasCorrespondingExistingTimePeriod As Boolean
            Get
                Return _hasCorrespondingExistingTimePeriod
            End Get
        End Property

        Public ReadOnly Property OriginalStartTime As TimeSpan
            Get
                Return _origStartTs
            End Get
        End Property

        Public ReadOnly Property OriginalEndTime As TimeSpan
            Get
                Return _origEndTs
            End Get
        End Property

        Public ReadOnly Property UserAdded As Boolean
            Get
                Return _userAddedBlock
            End Get
        End Property

        Public ReadOnly Property UserChanged As Boolean
            Get
                Return _userChanged
            End Get
        End Property

        Public ReadOnly Property StartKey As TimeSpan
            Get
                Return _startKey
            End Get
        End Property

        Public Property StartTS As TimeSpan
            Get
                Return _startTs
            End Get
            Set(value As TimeSpan)
                ' Changing StartTS or EndTS rebuilds TimePeriod from both current values and sets
                ' HasChangedParameters; assigning the same value does nothing.
                If _startTs <> value Then
                    _startTs = value
                    _tp = New TimePeriod(StartTS.Days, StartTS, EndTS, EndTS.Days)
                    _hasChangedParameters = True
                End If
            End Set
        End Property

        Public Property EndTS As TimeSpan
            Get
                Return _endTs
            End Get
            Set(value As TimeSpan)
                If _endTs <> value Then
                    _endTs = value
                    _tp = New TimePeriod(StartTS.Days, StartTS, EndTS, EndTS.Days)
                    _hasChangedParameters = True
                End If
            End Set
        End Property

        Public ReadOnly Property HasChangedParameters
            Get
                Return _hasChangedParameters
            End Get
        End Property

        Public ReadOnly Property MarkedForDelete As Boolean
            Get
                Return _markForDeletion
            End Get
        End Property

        ''' <summary>
        ''' Parses "key~value~userAdded~userChanged", with the key as d_h_m_s and the value as
        ''' d:h:m:s. The flags come from the start string only, and only when both strings have that
        ''' many parts; TryParse leaves them False otherwise.
        ''' </summary>
        Public Sub New(timePeriodStart As String, timePeriodEnd As String, timeZone As TimeZone)
            Dim startnc = timePeriodStart.Split("~"c)
            Dim endnc = timePeriodEnd.Split("~"c)
            Dim startArr = startnc(0).Split("_")
            Dim endArr = endnc(0).Split("_")
            If startnc.Length > 2 And endnc.Length > 2 Then
                Boolean.TryParse(startnc(2), _userAddedBlock)
            End If
            If startnc.Length > 3 And endnc.Length > 3 Then
                Boolean.TryParse(startnc(3), _userChanged)
            End If
            ' The key is the start of an existing period and also serves as the original start
            ' time.
            If startArr.Length = 4 Then
                _startKey = New TimeSpan(CInt(startArr(0)), CInt(startArr(1)), CInt(startArr(2)), CInt(startArr(3)))
                _origStartTs = New TimeSpan(CInt(startArr(0)), CInt(startArr(1)), CInt(startArr(2)), CInt(startArr(3)))
            End If
            ' An unparsed end key stays TimeSpan.Zero rather than the sentinel, so it passes the
            ' key check only when the start key is also zero.
            Dim endKey As New TimeSpan
            If endArr.Length = 4 Then
                endKey = New TimeSpan(CInt(endArr(0)), CInt(endArr(1)), CInt(endArr(2)), CInt(endArr(3)))
            End If
            If _startKey = endKey AndAlso _startKey <> New TimeSpan(-1, 0, 0, 0, 0) Then
                Dim start = startnc(1).Split(":")
                Dim [end] = endnc(1).Split(":")

                If start.Length = 4 Then
                    _startTs = New TimeSpan(CInt(start(0)), CInt(start(1)), CInt(start(2)), CInt(start(3)))
                Else
                    ' An unparseable start value marks the row for deletion.
                    _startTs = New TimeSpan(-1, 0, 0, 0, 0)
                    _markForDeletion = True
                End If
                If [end].Length = 4 Then
                    _endTs = New TimeSpan(CInt([end](0)), CInt([end](1)), CInt([end](2)), CInt([end](3)))
                    _origEndTs = New TimeSpan(CInt([end](0)), CInt([end](1)), CInt([end](2)), CInt([end](3)))
                Else
                    _endTs = New TimeSpan(-1, 0, 0, 0, 0)
                End If
                ' Start and end must fall on the same day and be in order. A sentinel start with a
                ' real end fails this test, so a row reaches ApplyEPlexTimePeriods as a deletion
                ' only when its end value is unparseable too.
                If _startTs.Days <> _endTs.Days OrElse _startTs > _endTs Then
                    _errors.Add(Global.AuroraWeb.HtmlHelpers.AuroraWebExtensions.RetrieveResource("EPlexScheduleTPCannotCross"))
                Else
                    ' Finds the zone period with this row's key. HasChangedParameters compares
                    ' that period with the proposed times, and OriginalEndTime becomes its end
                    ' trimmed to days, hours and minutes.
                    Dim existingTimePeriod = timeZone.TimeZoneTimePeriods.FirstOrDefault(Function(x) x.StartTime = StartKey)
                    If existingTimePeriod Is Nothing Then
                        _hasCorrespondingExistingTimePeriod = False
                    Else
                        _hasChangedParameters = existingTimePeriod.StartTime <> Me.StartTS OrElse existingTimePeriod.EndTime <> Me.EndTS
                        _origEndTs = New TimeSpan(existingTimePeriod.EndTime.Days, existingTimePeriod.EndTime.Hours, existingTimePeriod.EndTime.Minutes, 0)
                        _hasCorrespondingExistingTimePeriod = True
                    End If
                    ' TimePeriod is built only for rows that passed the checks; rows with errors
                    ' leave it Nothing.
                    _tp = New TimePeriod(StartTS.Days, StartTS, EndTS, EndTS.Days)
                End If
            Else
                ' Mismatched or unparseable keys are reported with the InvalidTimDetails resource
                ' text.
                _errors.Add(Global.AuroraWeb.HtmlHelpers.AuroraWebExtensions.RetrieveResource("InvalidTimDetails"))
            End If
        End Sub

        Public ReadOnly Property Errors As List(Of String)
            Get
                Return _errors
            End Get
        End Property

    End Class
End Class
