''' <summary>
''' A schedule ([TimeZone]): weekly time periods, holiday periods and default off times. Times
''' are week offsets: TimeSpan.Days is the day (0 = Sunday ... 6 = Saturday).
''' </summary>
Public Class TimeZone
    Inherits Base

    Private Shared ReadOnly DayColumns As String() = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
    Private _loaded As Boolean
    Private ReadOnly _timeZoneTimePeriods As New List(Of TimePeriod)
    Private ReadOnly _holidayTimePeriods As New List(Of List(Of TimePeriod)) From {New List(Of TimePeriod), New List(Of TimePeriod), New List(Of TimePeriod)}
    Private ReadOnly _defaultOffTimes As New ObservableCollection(Of TimePeriod)
    Private ReadOnly _defaultHolidayOffTimes As New ObservableCollection(Of TimePeriod)

    Public Property Name As String
    Public Property Type As Enums.ScheduleTypes
    Public Property WasDeleted As Boolean

    ''' <summary>
    ''' Placeholder choice "no schedule".
    ''' </summary>
    Public Shared ReadOnly Property NotApplicable As New TimeZone() With {.ID = Guid.Empty, .Name = "", .IsNew = False, ._loaded = True}

    ''' <summary>
    ''' The built-in 24-hour schedule of doors and floors.
    ''' </summary>
    Public Shared ReadOnly Property AllDay As New TimeZone() With {.ID = New Guid("846e966e-2400-2400-2400-2400846e966e"), .Name = "All Day", .IsNew = False, ._loaded = True}

    ''' <summary>
    ''' The ID the comms service reads as "no access" (a group access level of Not Applicable).
    ''' </summary>
    Friend Shared ReadOnly NoAccessID As New Guid("846e966e-0000-0000-0000-0000846e966e")

    ''' <summary>
    ''' The built-in always-on schedule of E-Plex locks.
    ''' </summary>
    Public Shared ReadOnly Property Always As New TimeZone() With {.ID = New Guid("00000000-0000-0000-0000-000000000002"), .Name = "Always", .Type = Enums.ScheduleTypes.EPlex, .IsNew = False, ._loaded = True}

    Friend Shared Function FromRow(row As DataRow) As TimeZone
        Return New TimeZone() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"),
                                    .Type = DAL.Field(Of Enums.ScheduleTypes)(row, "Type"), .WasDeleted = DAL.Field(Of Boolean)(row, "Deleted"), .IsNew = False}
    End Function

    ''' <summary>
    ''' The built-in choices (Not Applicable, All Day, Always) and every stored schedule.
    ''' </summary>
    Friend Shared Function LoadAll() As IEnumerable(Of TimeZone)
        Return {NotApplicable, AllDay, Always}.Concat(From row As DataRow In DAL.FillDataTable("SELECT ID, Name, Type, Deleted FROM [TimeZone] WHERE Deleted = 0 ORDER BY Name").Rows Select FromRow(row))
    End Function

    Public ReadOnly Property TimeZoneTimePeriods As List(Of TimePeriod)
        Get
            EnsureLoaded()
            Return _timeZoneTimePeriods
        End Get
    End Property

    ''' <summary>
    ''' Periods of holidays 1 to 3 (index 0 to 2).
    ''' </summary>
    Public ReadOnly Property HolidayTimePeriods As List(Of List(Of TimePeriod))
        Get
            EnsureLoaded()
            Return _holidayTimePeriods
        End Get
    End Property

    Public ReadOnly Property DefaultOffTimes As ObservableCollection(Of TimePeriod)
        Get
            EnsureLoaded()
            Return _defaultOffTimes
        End Get
    End Property

    Public ReadOnly Property DefaultHolidayOffTimes As ObservableCollection(Of TimePeriod)
        Get
            EnsureLoaded()
            Return _defaultHolidayOffTimes
        End Get
    End Property

    Private Sub EnsureLoaded()
        If Not _loaded Then Refresh(True)
    End Sub

    ''' <summary>
    ''' Reads the Schedule rows: each row holds one start/stop pair per weekday and per holiday;
    ''' rows marked IsDefaultOffSchedule hold the default off times.
    ''' </summary>
    Public Sub Refresh(force As Boolean)
        If _loaded AndAlso Not force Then Return
        _timeZoneTimePeriods.Clear()
        _defaultOffTimes.Clear()
        _defaultHolidayOffTimes.Clear()
        For Each holiday As List(Of TimePeriod) In _holidayTimePeriods
            holiday.Clear()
        Next
        If Not IsNew Then
            For Each row As DataRow In DAL.FillDataTable("SELECT * FROM Schedule WHERE TimeZone_ID = @TimeZone_ID", "@TimeZone_ID", ID).Rows
                Dim isDefaultOff As Boolean = DAL.Field(Of Boolean)(row, "IsDefaultOffSchedule")
                For day As Integer = 0 To 6
                    Dim period As TimePeriod = PeriodFromRow(row, DayColumns(day), day)
                    If period Is Nothing Then Continue For
                    If isDefaultOff Then _defaultOffTimes.Add(period) Else _timeZoneTimePeriods.Add(period)
                Next
                For holiday As Integer = 1 To 3
                    ' A default holiday off time carries its holiday (0 to 2) as its day.
                    Dim period As TimePeriod = PeriodFromRow(row, $"Holiday{holiday}", If(isDefaultOff, holiday - 1, 0))
                    If period Is Nothing Then Continue For
                    If isDefaultOff Then _defaultHolidayOffTimes.Add(period) Else _holidayTimePeriods(holiday - 1).Add(period)
                Next
            Next
        End If
        _loaded = True
    End Sub

    Private Shared Function PeriodFromRow(row As DataRow, prefix As String, day As Integer) As TimePeriod
        Dim start As Date? = DAL.Field(Of Date?)(row, prefix & "Start")
        Dim [stop] As Date? = DAL.Field(Of Date?)(row, prefix & "Stop")
        If Not start.HasValue OrElse Not [stop].HasValue Then Return Nothing
        Return New TimePeriod(day, New TimeSpan(day, start.Value.Hour, start.Value.Minute, 0), New TimeSpan(day, [stop].Value.Hour, [stop].Value.Minute, 0), day)
    End Function

    Public Sub RejectChanges()
        If Not IsNew Then Refresh(True)
    End Sub

    ''' <summary>
    ''' Statements that write the schedule and rebuild its Schedule rows: row n holds the n-th
    ''' period of each day and of each holiday; default off times go in rows marked
    ''' IsDefaultOffSchedule with the same time as start and stop.
    ''' </summary>
    Friend Sub AppendSaveStatements(statements As List(Of Object()))
        If String.IsNullOrWhiteSpace(Name) Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("NameRequired"))
        statements.Add(New Object() {"IF EXISTS (SELECT 1 FROM [TimeZone] WHERE ID = @ID) UPDATE [TimeZone] SET Name = @Name, Type = @Type WHERE ID = @ID ELSE INSERT INTO [TimeZone] (ID, Name, Type) VALUES (@ID, @Name, @Type)",
                                     "@ID", ID, "@Name", Name, "@Type", CInt(Type)})
        statements.Add(New Object() {"DELETE FROM Schedule WHERE TimeZone_ID = @ID", "@ID", ID})
        AppendScheduleRows(statements, False, TimeZoneTimePeriods, HolidayTimePeriods)
        AppendScheduleRows(statements, True, DefaultOffTimes, From holiday In {0, 1, 2} Select DefaultHolidayOffTimes.Where(Function(p) p.Day = holiday).ToList())
    End Sub

    Private Sub AppendScheduleRows(statements As List(Of Object()), isDefaultOff As Boolean, weekly As IEnumerable(Of TimePeriod), holidays As IEnumerable(Of List(Of TimePeriod)))
        Dim byColumn As New Dictionary(Of String, List(Of TimePeriod))
        For day As Integer = 0 To 6
            Dim weekDay As Integer = day
            byColumn(DayColumns(day)) = weekly.Where(Function(p) p.Day = weekDay).OrderBy(Function(p) p.StartTime).ToList()
        Next
        Dim holidayNumber As Integer = 1
        For Each holiday As List(Of TimePeriod) In holidays
            byColumn($"Holiday{holidayNumber}") = holiday.OrderBy(Function(p) p.StartTime).ToList()
            holidayNumber += 1
        Next
        Dim rowCount As Integer = byColumn.Values.Max(Function(l) l.Count)
        Dim baseDate As New Date(1900, 1, 1)
        For rowIndex As Integer = 0 To rowCount - 1
            Dim currentRow As Integer = rowIndex
            Dim columns As New List(Of String) From {"ID", "TimeZone_ID", "IsDefaultOffSchedule"}
            Dim values As New List(Of Object) From {"@RowID", Guid.NewGuid(), "@ID", ID, "@IsDefaultOffSchedule", isDefaultOff}
            For Each column As KeyValuePair(Of String, List(Of TimePeriod)) In byColumn.Where(Function(c) c.Value.Count > currentRow)
                Dim period As TimePeriod = column.Value(rowIndex)
                columns.AddRange({column.Key & "Start", column.Key & "Stop"})
                values.AddRange({$"@{column.Key}Start", baseDate.Add(New TimeSpan(period.StartTime.Hours, period.StartTime.Minutes, 0)),
                                 $"@{column.Key}Stop", baseDate.Add(New TimeSpan(period.EndTime.Hours, period.EndTime.Minutes, 0))})
            Next
            Dim statement As New List(Of Object) From {$"INSERT INTO Schedule ({String.Join(", ", columns)}) VALUES ({String.Join(", ", values.Where(Function(v, index) index Mod 2 = 0))})"}
            statement.AddRange(values)
            statements.Add(statement.ToArray())
        Next
    End Sub

    ''' <summary>
    ''' Adds a weekly period. It must start and end on one day and end after it starts; unless
    ''' ignoreOverlap, it may not overlap another period. With merge, periods it overlaps are
    ''' taken into it (it then spans them all).
    ''' </summary>
    Public Sub AddTimePeriod(period As TimePeriod, Optional ignoreOverlap As Boolean = False, Optional merge As Boolean = False)
        ValidatePeriod(period)
        Dim overlapping As List(Of TimePeriod) = TimeZoneTimePeriods.Where(Function(p) p.StartTime < period.EndTime AndAlso period.StartTime < p.EndTime).ToList()
        If overlapping.Count > 0 AndAlso Not ignoreOverlap Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("TimePeriodOverlap"))
        If merge Then
            For Each other As TimePeriod In overlapping
                If other.StartTime < period.StartTime Then period.StartTime = other.StartTime
                If other.EndTime > period.EndTime Then period.EndTime = other.EndTime
                TimeZoneTimePeriods.Remove(other)
            Next
        End If
        TimeZoneTimePeriods.Add(period)
    End Sub

    Private Shared Sub ValidatePeriod(period As TimePeriod)
        If period.StartTime.Days <> period.EndTime.Days OrElse period.StartTime.Days < 0 OrElse period.StartTime.Days > 6 OrElse period.EndTime <= period.StartTime Then
            Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("TimePeriodInvalid"))
        End If
    End Sub

    Public Sub RemoveTimePeriod(period As TimePeriod)
        TimeZoneTimePeriods.Remove(period)
    End Sub

    ''' <summary>
    ''' Adds a period to holiday index 0 to 2 (holidays 1 to 3); it may not overlap another
    ''' period of that holiday.
    ''' </summary>
    Public Sub AddHolidayTimePeriod(period As TimePeriod, holidayIndex As Integer)
        ValidatePeriod(period)
        If HolidayTimePeriods(holidayIndex).Any(Function(p) p.StartTime < period.EndTime AndAlso period.StartTime < p.EndTime) Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("TimePeriodOverlap"))
        HolidayTimePeriods(holidayIndex).Add(period)
    End Sub

    Public Sub RemoveHolidayTimePeriod(period As TimePeriod)
        For Each holiday As List(Of TimePeriod) In HolidayTimePeriods
            holiday.Remove(period)
        Next
    End Sub

    Public Sub AddDefaultOffTime(day As Integer, time As TimeSpan)
        DefaultOffTimes.Add(New TimePeriod(day, time, time, day))
    End Sub

    Public Sub RemoveDefaultOffTime(day As Integer, time As TimeSpan)
        RemoveOffTime(DefaultOffTimes, day, time)
    End Sub

    ''' <summary>
    ''' Adds an off time to holiday 1 to 3; its Day is the holiday index (0 to 2), as in time.
    ''' </summary>
    Public Sub AddDefaultHolidayOffTime(holidayNumber As Integer, time As TimeSpan)
        DefaultHolidayOffTimes.Add(New TimePeriod(holidayNumber - 1, time, time, holidayNumber - 1))
    End Sub

    ''' <summary>
    ''' Removes an off time of holiday index 0 to 2.
    ''' </summary>
    Public Sub RemoveDefaultHolidayOffTime(holidayIndex As Integer, time As TimeSpan)
        RemoveOffTime(DefaultHolidayOffTimes, holidayIndex, time)
    End Sub

    Private Shared Sub RemoveOffTime(offTimes As ObservableCollection(Of TimePeriod), day As Integer, time As TimeSpan)
        Dim existing As TimePeriod = offTimes.FirstOrDefault(Function(p) p.Day = day AndAlso p.StartTime = time)
        If existing IsNot Nothing Then offTimes.Remove(existing)
    End Sub

    ''' <summary>
    ''' Number of weekly periods (other than the one at ignoreIndex) that overlap the given one.
    ''' </summary>
    Public Function CheckTimePeriodOverlap(period As TimePeriod, ignoreIndex As Integer) As Integer
        Dim overlaps As Integer = 0
        For index As Integer = 0 To TimeZoneTimePeriods.Count - 1
            If index = ignoreIndex OrElse TimeZoneTimePeriods(index) Is period Then Continue For
            Dim other As TimePeriod = TimeZoneTimePeriods(index)
            If period.StartTime < other.EndTime AndAlso other.StartTime < period.EndTime Then overlaps += 1
        Next
        Return overlaps
    End Function
End Class

''' <summary>
''' A span of the week: start and end as week offsets, Day the day it starts on.
''' </summary>
Public Class TimePeriod
    Public Property Day As Integer
    Public Property EndDay As Integer
    Public Property StartTime As TimeSpan
    Public Property EndTime As TimeSpan

    Public Sub New(startDay As Integer, startTime As TimeSpan, endTime As TimeSpan, endDay As Integer)
        Day = startDay
        Me.StartTime = startTime
        Me.EndTime = endTime
        Me.EndDay = endDay
    End Sub
End Class

''' <summary>
''' A schedule in use on a site (SiteTimeZones).
''' </summary>
Public Class TimeZoneSettingsBySite
    Public Property Site As Site
    Public Property TimeZone As TimeZone
    Public Property TimeZoneNumber As Integer

    ''' <summary>
    ''' Discards unsaved changes; a schedule never saved leaves its site's list.
    ''' </summary>
    Public Sub RejectChanges()
        If TimeZone.IsNew Then Site.TimeZones.Remove(Me) Else TimeZone.RejectChanges()
    End Sub
End Class

''' <summary>
''' The schedules of one site.
''' </summary>
Public Class TimeZoneSettingsBySiteList
    Inherits BusinessObjectList(Of TimeZoneSettingsBySite)

    Private ReadOnly _site As Site

    Public Sub New(site As Site)
        MyBase.New(Function() Load(site))
        _site = site
    End Sub

    Private Shared Function Load(site As Site) As IEnumerable(Of TimeZoneSettingsBySite)
        Return From row As DataRow In DAL.FillDataTable("SELECT t.ID, t.Name, t.Type, t.Deleted, st.TimeZoneNumber FROM SiteTimeZones st INNER JOIN [TimeZone] t ON t.ID = st.TimeZone_ID WHERE st.Site_ID = @Site_ID AND t.Deleted = 0 ORDER BY st.TimeZoneNumber", "@Site_ID", site.ID).Rows
               Select New TimeZoneSettingsBySite() With {.Site = site, .TimeZone = TimeZone.FromRow(row), .TimeZoneNumber = DAL.Field(Of Integer)(row, "TimeZoneNumber")}
    End Function

    Public Overloads Function Contains(timeZone As TimeZone) As Boolean
        Return Me.Any(Function(s) s.TimeZone = timeZone)
    End Function

    ''' <summary>
    ''' A new, unsaved schedule of the given type for this site. An E-Plex schedule holds one
    ''' period a day and starts with the whole of every day (00:00 to 23:59).
    ''' </summary>
    Public Function Create(type As Enums.ScheduleTypes) As TimeZoneSettingsBySite
        Dim settings As New TimeZoneSettingsBySite() With {.Site = _site, .TimeZone = New TimeZone() With {.Type = type}}
        If type = Enums.ScheduleTypes.EPlex Then
            For day As Integer = 0 To 6
                settings.TimeZone.TimeZoneTimePeriods.Add(New TimePeriod(day, New TimeSpan(day, 0, 0, 0), New TimeSpan(day, 23, 59, 0), day))
            Next
        End If
        Add(settings)
        Return settings
    End Function

    ''' <summary>
    ''' Writes every schedule of the site ([TimeZone], SiteTimeZones and its Schedule rows) and
    ''' has the panels' schedules sent again.
    ''' </summary>
    Public Sub Save()
        Dim statements As New List(Of Object())
        Dim nextNumber As Integer = If(Count = 0, 1, Me.Max(Function(s) s.TimeZoneNumber) + 1)
        For Each settings As TimeZoneSettingsBySite In Me
            If settings.TimeZoneNumber = 0 Then
                settings.TimeZoneNumber = nextNumber
                nextNumber += 1
            End If
            settings.TimeZone.AppendSaveStatements(statements)
            statements.Add(New Object() {"DELETE FROM SiteTimeZones WHERE Site_ID = @Site_ID AND TimeZone_ID = @TimeZone_ID", "@Site_ID", _site.ID, "@TimeZone_ID", settings.TimeZone.ID})
            statements.Add(New Object() {"INSERT INTO SiteTimeZones (Site_ID, TimeZone_ID, TimeZoneNumber) VALUES (@Site_ID, @TimeZone_ID, @TimeZoneNumber)",
                                         "@Site_ID", _site.ID, "@TimeZone_ID", settings.TimeZone.ID, "@TimeZoneNumber", settings.TimeZoneNumber})
        Next
        DAL.ExecuteInTransaction(statements)
        For Each settings As TimeZoneSettingsBySite In Me
            settings.TimeZone.IsNew = False
        Next
        ApplicationSettings.TimeZones.Refresh(True)
        ServerPackage.QueueScheduleAndGroupDownload(_site.Panels)
    End Sub

    ''' <summary>
    ''' Deletes a schedule of the site and has the panels' schedules sent again. Once no site
    ''' uses the schedule, the group access levels on it become "no access".
    ''' </summary>
    Public Sub Delete(settings As TimeZoneSettingsBySite)
        Dim statements As New List(Of Object()) From {
            New Object() {"DELETE FROM SiteTimeZones WHERE Site_ID = @Site_ID AND TimeZone_ID = @TimeZone_ID", "@Site_ID", _site.ID, "@TimeZone_ID", settings.TimeZone.ID},
            New Object() {"UPDATE [TimeZone] SET Deleted = 1 WHERE ID = @TimeZone_ID AND NOT EXISTS (SELECT 1 FROM SiteTimeZones WHERE TimeZone_ID = @TimeZone_ID)", "@TimeZone_ID", settings.TimeZone.ID}}
        For Each table As String In {"DoorGroupAccessLevel", "ElevatorGroupAccessLevel", "EPlexGroupAccessLevel"}
            statements.Add(New Object() {$"UPDATE {table} SET TimeZone_ID = @NoAccess WHERE TimeZone_ID = @TimeZone_ID AND NOT EXISTS (SELECT 1 FROM SiteTimeZones WHERE TimeZone_ID = @TimeZone_ID)", "@NoAccess", TimeZone.NoAccessID, "@TimeZone_ID", settings.TimeZone.ID})
        Next
        DAL.ExecuteInTransaction(statements)
        settings.TimeZone.WasDeleted = True
        Remove(settings)
        ApplicationSettings.TimeZones.Refresh(True)
        ServerPackage.QueueScheduleAndGroupDownload(_site.Panels, afterDelete:=True)
    End Sub

End Class

''' <summary>
''' Which group may use a device, on which schedule: one row of DoorGroupAccessLevel,
''' EPlexGroupAccessLevel or ElevatorGroupAccessLevel. A pair without a row has the schedule Not
''' Applicable.
''' </summary>
Public MustInherit Class GroupAccessLevel
    Public Property Group As Group
    Public Property TimeZone As TimeZone
    Friend Property Device As Device

    ''' <summary>
    ''' The TimeZone_ID of the row as it was read; Nothing when there was no row.
    ''' </summary>
    Friend Property StoredTimeZoneID As Guid?

    ''' <summary>
    ''' The TimeZone_ID to store: Not Applicable is stored as the comms service's "no access".
    ''' </summary>
    Friend ReadOnly Property TimeZoneIDToStore As Guid
        Get
            Return If(TimeZone Is Nothing OrElse TimeZone = TimeZone.NotApplicable, TimeZone.NoAccessID, TimeZone.ID)
        End Get
    End Property
End Class

Public Class DoorGroupAccessLevel
    Inherits GroupAccessLevel

    Public ReadOnly Property Reader As Reader
        Get
            Return DirectCast(Device, Reader)
        End Get
    End Property
End Class

Public Class EPlexGroupAccessLevel
    Inherits GroupAccessLevel

    Public ReadOnly Property EPlexDoor As EPlexDoor
        Get
            Return DirectCast(Device, EPlexDoor)
        End Get
    End Property
End Class

Public Class ElevatorGroupAccessLevel
    Inherits GroupAccessLevel

    Public ReadOnly Property Floor As Floor
        Get
            Return DirectCast(Device, Floor)
        End Get
    End Property
End Class

''' <summary>
''' The access levels of a site for every pair of device and group. Save writes the rows and
''' has the devices' group tables sent again.
''' </summary>
Public Class GroupAccessLevelList(Of T As {GroupAccessLevel, New})
    Inherits BusinessObjectList(Of T)

    Private ReadOnly _table As String
    Private ReadOnly _deviceColumn As String
    Private ReadOnly _afterSave As Action

    Friend Sub New(site As Site, table As String, deviceColumn As String, devices As Func(Of IEnumerable(Of Device)), afterSave As Action)
        MyBase.New(Function() Load(site, table, deviceColumn, devices()))
        _table = table
        _deviceColumn = deviceColumn
        _afterSave = afterSave
    End Sub

    Private Shared Function Load(site As Site, table As String, deviceColumn As String, devices As IEnumerable(Of Device)) As IEnumerable(Of T)
        Dim levels As New List(Of T)
        ' The rows of the site's groups, read once for all devices.
        Dim rowsByDevice As ILookup(Of Guid, DataRow) = DAL.FillDataTable($"SELECT l.{deviceColumn}, l.Group_ID, l.TimeZone_ID FROM {table} l INNER JOIN SiteGroups sg ON sg.Group_ID = l.Group_ID WHERE sg.Site_ID = @Site_ID", "@Site_ID", site.ID).
            Rows.Cast(Of DataRow)().ToLookup(Function(r) DAL.Field(Of Guid)(r, deviceColumn))
        For Each device As Device In devices
            Dim rows As IEnumerable(Of DataRow) = rowsByDevice(device.ID)
            For Each group As Group In site.Groups
                Dim groupID As Guid = group.ID
                Dim row As DataRow = rows.FirstOrDefault(Function(r) DAL.Field(Of Guid)(r, "Group_ID") = groupID)
                Dim storedID As Guid? = If(row Is Nothing, Nothing, DAL.Field(Of Guid?)(row, "TimeZone_ID"))
                levels.Add(New T() With {.Device = device, .Group = group, .TimeZone = FindTimeZone(storedID), .StoredTimeZoneID = If(row Is Nothing, New Guid?(), If(storedID, Guid.Empty))})
            Next
        Next
        Return levels
    End Function

    ''' <summary>
    ''' Writes the levels whose schedule changed, then has the devices' group tables sent
    ''' again. When one of their rows changed in the database since it was read, nothing is
    ''' written: those levels take the database's value as the one read (so saving again
    ''' overwrites it) and ValvivioConcurrencyException is thrown.
    ''' </summary>
    Public Sub Save()
        Dim changed As List(Of T) = Me.Where(Function(l) Not l.StoredTimeZoneID.HasValue OrElse l.StoredTimeZoneID.Value <> l.TimeZoneIDToStore).
                                       Where(Function(l) l.StoredTimeZoneID.HasValue OrElse l.TimeZoneIDToStore <> TimeZone.NoAccessID).ToList()
        If changed.Count = 0 Then Return
        Dim statements As New List(Of Object())
        Dim conflicts As New List(Of Tuple(Of T, Guid?))
        For Each level As T In changed
            Dim rows As DataTable = DAL.FillDataTable($"SELECT TimeZone_ID FROM {_table} WHERE {_deviceColumn} = @Device_ID AND Group_ID = @Group_ID", "@Device_ID", level.Device.ID, "@Group_ID", level.Group.ID)
            Dim current As Guid? = If(rows.Rows.Count = 0, New Guid?(), If(DAL.Field(Of Guid?)(rows.Rows(0), "TimeZone_ID"), Guid.Empty))
            If Not Nullable.Equals(current, level.StoredTimeZoneID) Then conflicts.Add(Tuple.Create(level, current))
            statements.Add(New Object() {$"DELETE FROM {_table} WHERE {_deviceColumn} = @Device_ID AND Group_ID = @Group_ID", "@Device_ID", level.Device.ID, "@Group_ID", level.Group.ID})
            statements.Add(New Object() {$"INSERT INTO {_table} ({_deviceColumn}, Group_ID, TimeZone_ID) VALUES (@Device_ID, @Group_ID, @TimeZone_ID)",
                                         "@Device_ID", level.Device.ID, "@Group_ID", level.Group.ID, "@TimeZone_ID", level.TimeZoneIDToStore})
        Next
        If conflicts.Count > 0 Then
            For Each conflict As Tuple(Of T, Guid?) In conflicts
                conflict.Item1.StoredTimeZoneID = conflict.Item2
            Next
            Throw New ValvivioConcurrencyException(Utils.GetResource("RecordChanged"))
        End If
        DAL.ExecuteInTransaction(statements)
        For Each level As T In changed
            level.StoredTimeZoneID = level.TimeZoneIDToStore
        Next
        _afterSave()
    End Sub
End Class

Friend Module ScheduleLookup
    ''' <summary>
    ''' The schedule with that ID: a stored one, All Day, Always, or Not Applicable for none.
    ''' </summary>
    Friend Function FindTimeZone(timeZoneID As Guid?) As TimeZone
        If Not timeZoneID.HasValue OrElse timeZoneID.Value = Guid.Empty OrElse timeZoneID.Value = TimeZone.NoAccessID Then Return TimeZone.NotApplicable
        If timeZoneID.Value = TimeZone.AllDay.ID Then Return TimeZone.AllDay
        If timeZoneID.Value = TimeZone.Always.ID Then Return TimeZone.Always
        Return If(ApplicationSettings.TimeZones.FirstOrDefault(Function(t) t.ID = timeZoneID.Value), TimeZone.NotApplicable)
    End Function
End Module
