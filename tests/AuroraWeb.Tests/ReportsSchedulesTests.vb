Imports System.Data.SqlClient

''' <summary>
''' A user of its own with a site of its own (an access panel with one door and reader, an
''' elevator bank with one floor, two groups and a door schedule), written straight into the
''' test database, so the report, schedule and access level tests see only their own rows.
''' </summary>
Public Class ReportsSchedulesSite
    ''' <summary>
    ''' Each instance gets the prefix plus the first 8 of the 32 hex digits of a new GUID. The tests
    ''' share one database, and this keeps every run's user, site name and rows apart.
    ''' </summary>
    Public ReadOnly UserName As String = "reports-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Public ReadOnly UserID As Guid = Guid.NewGuid()
    Public ReadOnly SiteID As Guid = Guid.NewGuid()
    Public ReadOnly PanelID As Guid = Guid.NewGuid()
    Public ReadOnly ElevatorPanelID As Guid = Guid.NewGuid()
    Public ReadOnly DoorID As Guid = Guid.NewGuid()
    Public ReadOnly ReaderID As Guid = Guid.NewGuid()
    Public ReadOnly BankID As Guid = Guid.NewGuid()
    Public ReadOnly FloorID As Guid = Guid.NewGuid()
    Public ReadOnly GroupID As Guid = Guid.NewGuid()
    Public ReadOnly OtherGroupID As Guid = Guid.NewGuid()
    Public ReadOnly ScheduleID As Guid = Guid.NewGuid()
    Public ReadOnly DoorGroupID As Guid = Guid.NewGuid()
    Public ReadOnly EPlexDoorID As Guid = Guid.NewGuid()
    Public ReadOnly EPlexGroupID As Guid = Guid.NewGuid()
    Public ReadOnly EPlexScheduleID As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Built once from WebHost.DatabasePort, so the helpers reach the same SQL Server instance and
    ''' Aurora catalog the started site uses. It signs in with a SQL login, not Windows
    ''' authentication.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString As String = $"Data Source=127.0.0.1,{WebHost.DatabasePort};Initial Catalog=Aurora;User ID=sa;Password=AccessControl1;Integrated Security=False"

    ''' <summary>
    ''' Each row is written after the rows whose IDs it carries: principal before roles and site
    ''' links, panel before ACU, door and reader, bank before ECU and floors, door group before the
    ''' ePlex door. Groups take numbers 1 to 3 and schedules take 1 and 2, which the later tests
    ''' build on.
    ''' </summary>
    Public Sub New()
        Execute("INSERT INTO ValvivioPrincipal (ID, UserName, RequiresPasswordReset) VALUES (@p0, @p1, 0)", UserID, UserName)
        ' These are the roles the controllers under test are reached through. AddUser copies them
        ' from the table rather than from this list.
        For Each role As String In {"IsWebEnabled", "CanRunReports", "View-People", "View-TimeZones", "Add-TimeZones", "Edit-TimeZones", "Delete-TimeZones", "View-GroupAccessLevels", "Edit-GroupAccessLevels"}
            Execute("INSERT INTO ValvivioPrincipalRoles (Principal_ID, RoleName) VALUES (@p0, @p1)", UserID, role)
        Next
        Execute("INSERT INTO Site (ID, Name) VALUES (@p0, @p1)", SiteID, "Site " & UserName)
        Execute("INSERT INTO ValvivioPrincipalSites (Principal_ID, Site_ID) VALUES (@p0, @p1)", UserID, SiteID)
        Execute("INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, Number) VALUES (@p0, @p1, 0, 'A1', '0', 'Front panel', 1)", PanelID, SiteID)
        Execute("INSERT INTO ACU (Panel_ID) VALUES (@p0)", PanelID)
        Execute("INSERT INTO Door (ID, Panel_ID, Number, Name) VALUES (@p0, @p1, 1, 'Front door')", DoorID, PanelID)
        Execute("INSERT INTO Reader (ID, Panel_ID, Number) VALUES (@p0, @p1, 1)", ReaderID, PanelID)
        Execute("INSERT INTO DoorReaders (Door_ID, Reader_ID) VALUES (@p0, @p1)", DoorID, ReaderID)
        Execute("INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, Number) VALUES (@p0, @p1, 4, 'E1', '0', 'Lift panel', 2)", ElevatorPanelID, SiteID)
        Execute("INSERT INTO Bank (ID, Site_ID, Name) VALUES (@p0, @p1, 'Lifts')", BankID, SiteID)
        Execute("INSERT INTO ECU (Panel_ID, Bank_ID) VALUES (@p0, @p1)", ElevatorPanelID, BankID)
        ' Floor has no site column here; it reaches the site only through BankFloors and the bank.
        Execute("INSERT INTO [Floor] (ID, Name, Number) VALUES (@p0, 'Lobby', 1)", FloorID)
        Execute("INSERT INTO BankFloors (Bank_ID, Floor_ID) VALUES (@p0, @p1)", BankID, FloorID)
        For Each group As Tuple(Of Guid, Integer) In {Tuple.Create(GroupID, 1), Tuple.Create(OtherGroupID, 2)}
            Execute("INSERT INTO [Group] (ID, Number, Name, Active) VALUES (@p0, @p1, @p2, 1)", group.Item1, group.Item2, "Group " & group.Item2)
            Execute("INSERT INTO SiteGroups (Site_ID, Group_ID) VALUES (@p0, @p1)", SiteID, group.Item1)
        Next
        Execute("INSERT INTO [TimeZone] (ID, Name, Type) VALUES (@p0, 'Office hours', 0)", ScheduleID)
        Execute("INSERT INTO SiteTimeZones (Site_ID, TimeZone_ID, TimeZoneNumber) VALUES (@p0, @p1, 1)", SiteID, ScheduleID)
        ' Only the time of day is meaningful; the 1900-01-01 date part is a fixed carrier, and the
        ' tests compare TimeOfDay alone.
        Execute("INSERT INTO Schedule (TimeZone_ID, MondayStart, MondayStop) VALUES (@p0, '1900-01-01 08:00', '1900-01-01 17:00')", ScheduleID)
        Execute("INSERT INTO DoorGroup (ID, Site_ID, Name) VALUES (@p0, @p1, 'Rooms')", DoorGroupID, SiteID)
        Execute("INSERT INTO EPlexDoor (ID, Site_ID, Name, DoorGroup_ID) VALUES (@p0, @p1, 'Room 101', @p2)", EPlexDoorID, SiteID, DoorGroupID)
        ' IsEPlex = 1 marks this group as the one the ePlex access level page works with. Groups 1
        ' and 2 leave it at its default.
        Execute("INSERT INTO [Group] (ID, Number, Name, Active, IsEPlex) VALUES (@p0, 3, 'Guests', 1, 1)", EPlexGroupID)
        Execute("INSERT INTO SiteGroups (Site_ID, Group_ID) VALUES (@p0, @p1)", SiteID, EPlexGroupID)
        Execute("INSERT INTO [TimeZone] (ID, Name, Type) VALUES (@p0, 'Stay', 2)", EPlexScheduleID)
        Execute("INSERT INTO SiteTimeZones (Site_ID, TimeZone_ID, TimeZoneNumber) VALUES (@p0, @p1, 2)", SiteID, EPlexScheduleID)
        ' Linking the 'Stay' schedule to the door group is what lets the ePlex apply accept it for
        ' this door group.
        Execute("INSERT INTO DoorGroupSchedules (DoorGroup_ID, TimeZone_ID) VALUES (@p0, @p1)", DoorGroupID, EPlexScheduleID)
    End Sub

    ''' <summary>
    ''' Another user with the same roles and this site; returns the user name.
    ''' </summary>
    Public Function AddUser() As String
        ' The second principal shares the site and, through the INSERT ... SELECT, exactly the
        ' roles the first has at call time. Its name is the first user's name with "b" appended.
        Dim otherID As Guid = Guid.NewGuid()
        Execute("INSERT INTO ValvivioPrincipal (ID, UserName, RequiresPasswordReset) VALUES (@p0, @p1, 0)", otherID, UserName & "b")
        Execute("INSERT INTO ValvivioPrincipalRoles (Principal_ID, RoleName) SELECT @p0, RoleName FROM ValvivioPrincipalRoles WHERE Principal_ID = @p1", otherID, UserID)
        Execute("INSERT INTO ValvivioPrincipalSites (Principal_ID, Site_ID) VALUES (@p0, @p1)", otherID, SiteID)
        Return UserName & "b"
    End Function

    ''' <summary>
    ''' The report form's fields for this site (dates MM/dd/yyyy, all types, every column) with
    ''' the changes given (name, value...).
    ''' </summary>
    Public Function ReportFields(ParamArray changes As String()) As String()
        ' The invariant culture keeps the slashes whatever the machine culture is. Date.Today is
        ' local time, so near midnight this can differ from the UTC date.
        Dim today As String = Date.Today.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
        Dim fields As New Dictionary(Of String, String) From {
            {"previousSiteID", SiteID.ToString()}, {"SelectedSiteID", SiteID.ToString()}, {"DateSettings", "DateRange"}, {"FromDateString", today}, {"ToDateString", today},
            {"AllTransactions", "true"}, {"SelectedRegionalTimeZone", "UTC"}, {"IncludeReportSettings", "false"}, {"IncludeSiteReportColumn", "true"},
            {"IncludeACUReportColumn", "true"}, {"IncludePersonReportColumn", "true"}, {"IncludeCredentialReportColumn", "true"}}
        ' Changes are read as name/value pairs. A trailing name without a value is ignored,
        ' because the loop stops at Length - 2. A name already present is overwritten; a new name
        ' is added. For example, ("DateSettings", "NumberOfDays", "LastNumberOfDaysText", "2")
        ' replaces DateRange and adds the days field.
        For index As Integer = 0 To changes.Length - 2 Step 2
            fields(changes(index)) = changes(index + 1)
        Next
        ' The time parts are appended as repeated keys outside the dictionary, which could hold
        ' each key only once. The server thus gets three FromDateTime values (0, 0, 0) and three
        ' ToDateTime values (23, 59, 59), which makes the period span whole days, 12:00 AM to
        ' 11:59 PM.
        Return fields.SelectMany(Function(f) {f.Key, f.Value}).Concat({"FromDateTime", "0", "FromDateTime", "0", "FromDateTime", "0", "ToDateTime", "23", "ToDateTime", "59", "ToDateTime", "59"}).ToArray()
    End Function

    ''' <summary>
    ''' A transaction of the site's door as the comms service writes it (time in UTC).
    ''' </summary>
    Public Sub AddTransaction(utcTime As Date, type As Integer, surname As String)
        ' The row's other columns are fixed: given name Ann, credential 1234, location Front door
        ' and device 1. The reports therefore show "Ann " plus the surname passed in.
        Execute("INSERT INTO Alarm (ID, Type, [DateTime], Site_ID, Panel_ID, TransType, Surname, GivenName, Credential_Number, Location, Device_Number) VALUES (NEWID(), 2, @p0, @p1, @p2, @p3, @p4, 'Ann', '1234', 'Front door', 1)",
                utcTime, SiteID, PanelID, type, surname)
    End Sub

    ''' <summary>
    ''' The actions queued for the comms service, each as A (access panel) or E (lift panel)
    ''' and the action number, sorted.
    ''' </summary>
    Public Function QueuedActions() As List(Of String)
        ' Any queued row not for the access panel is labelled E. Distinct collapses repeated
        ' queueing of the same action, and the list is sorted as strings, so expected arrays are
        ' written in that order, e.g. {"A39", "A56", ...}.
        Return (From row As DataRow In Query("SELECT Panel_ID, RequestedAction FROM ServerPackage WHERE Site_ID = @p0", SiteID).Rows
                Select $"{If(CType(row("Panel_ID"), Guid) = PanelID, "A", "E")}{row("RequestedAction")}").Distinct().OrderBy(Function(q) q).ToList()
    End Function

    ''' <summary>
    ''' This runs through Query, and the table it builds for an INSERT is empty and dropped.
    ''' </summary>
    Public Shared Sub Execute(sql As String, ParamArray values As Object())
        Query(sql, values)
    End Sub

    Public Shared Function Query(sql As String, ParamArray values As Object()) As DataTable
        Using connection As New SqlConnection(ConnectionString), command As New SqlCommand(sql, connection)
            For index As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & index, values(index))
            Next
            connection.Open()
            Dim table As New DataTable()
            ' ExecuteReader works for statements without a result set as well; Load then leaves
            ' the table with no rows.
            Using reader As SqlDataReader = command.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Using
    End Function
End Class

''' <summary>
''' The transaction report through the site.
''' </summary>
Public Class ReportsTests
    <Fact>
    Public Sub TransactionReportShowsTheSiteTransactionsOnScreenAsPdfAndAsCsv()
        Dim data As New ReportsSchedulesSite()
        ' One minute ago falls inside both today's range and the last two days. Three days ago
        ' falls in neither, so "Outside" must never appear.
        data.AddTransaction(Date.UtcNow.AddMinutes(-1), 1, "Inside")
        data.AddTransaction(Date.UtcNow.AddDays(-3), 1, "Outside")
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            Dim form As Response = site.Get("/Reports/TransactionReport?siteID=" & data.SiteID.ToString())
            Assert.True(form.Status = 200, form.Text)
            Assert.Contains("Front door", form.Text)
            ' The form as served (today, the local time zone preselected) reports today's transaction.
            Assert.Contains("Ann Inside", New PostedForm(site, "/Reports/RunCSVReport", form.Text).Post().Text)
            ' NumberOfDays with 2 replaces the DateRange default. These fields are reused below
            ' for the CSV run.
            Dim fields As String() = data.ReportFields("DateSettings", "NumberOfDays", "LastNumberOfDaysText", "2")
            Dim screen As Response = site.Post("/Reports/RunReport", fields)
            Assert.True(screen.Status = 200, screen.Text)
            Assert.True(screen.Text.Contains("Ann Inside"), screen.Text)
            Assert.DoesNotContain("Outside", screen.Text)
            Dim pdf As Response = site.Post("/Reports/RunPDFReport", data.ReportFields("DateSettings", "NumberOfDays", "LastNumberOfDaysText", "2", "IncludeReportSettings", "true"))
            ' Only the media type is compared; anything after ";", such as a charset, is dropped.
            Assert.Equal("application/pdf", pdf.Header("Content-Type").Split(";"c)(0))
            Assert.StartsWith("%PDF", pdf.Text)
            ' The page's text (its deflated content stream, past the zlib header) has the settings line whole.
            Dim raw As String = Text.Encoding.GetEncoding(28591).GetString(pdf.Body)
            ' The stream data starts after "stream" plus a line feed (7 characters) and the 2-byte
            ' zlib header, hence + 9. DeflateStream reads raw deflate data, so the header must be
            ' skipped.
            Dim start As Integer = raw.IndexOf("stream" & vbLf, raw.IndexOf("/FlateDecode")) + 9
            Using page As New IO.StreamReader(New IO.Compression.DeflateStream(New IO.MemoryStream(pdf.Body, start, pdf.Body.Length - start), IO.Compression.CompressionMode.Decompress))
                ' The settings line is written as a single PDF text operator, so the whole "from -
                ' to" period appears in one Tj string. With the appended times it reads from 12:00
                ' AM to 11:59 PM.
                Assert.Matches("\(\d\d/\d\d/\d{4} 12:00 AM - \d\d/\d\d/\d{4} 11:59 PM\) Tj", page.ReadToEnd())
            End Using
            ' Trimming first drops the trailing line break, so the split yields no empty last
            ' entry. Either line ending is accepted.
            Dim csv As String() = site.Post("/Reports/RunCSVReport", fields).Text.Trim().Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Assert.Equal("""Date"",""Transaction"",""Location"",""Site"",""Panel"",""Person"",""Credential""", csv(0))
            ' Two lines means the header plus only the "Inside" row. The three-day-old transaction
            ' falls outside the two-day window.
            Assert.Equal(2, csv.Length)
            Assert.Contains("""Ann Inside"",""1234""", csv(1))
        End Using
    End Sub
End Class

''' <summary>
''' Schedules through the site.
''' </summary>
Public Class SchedulesTests
    <Fact>
    Public Sub ScheduleIsCreatedEditedAndDeletedAndItsDownloadsAreQueued()
        Dim data As New ReportsSchedulesSite()
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            ' The fixture's 'Office hours' schedule is listed for the site.
            Assert.Contains("Office hours", site.Get("/Schedules/Index/" & data.SiteID.ToString()).Text)
            Assert.Equal(200, site.Get($"/Schedules/Create/{data.SiteID}?scheduleType=DoorSchedule").Status)
            ' "2:6:0:0" after the tilde becomes a Tuesday start of 06:00, as the asserts below
            ' check.
            Dim created As Response = site.Post($"/Schedules/Create/{data.SiteID}?scheduleType=DoorSchedule", "SiteID", data.SiteID.ToString(), "PerformSave", "true", "Name", "Cleaners",
                                                "TimeZoneTimePeriodStarts", "2_23_59_59~2:6:0:0", "TimeZoneTimePeriodEnds", "2_23_59_59~2:9:30:0")
            ' A successful save redirects. On a failed save the page is re-shown with status 200,
            ' and its text becomes the assert message.
            Assert.True(created.Status = 302, created.Text)
            Dim schedule As DataRow = ReportsSchedulesSite.Query("SELECT t.ID, st.TimeZoneNumber, s.TuesdayStart, s.TuesdayStop FROM [TimeZone] t INNER JOIN SiteTimeZones st ON st.TimeZone_ID = t.ID INNER JOIN Schedule s ON s.TimeZone_ID = t.ID WHERE st.Site_ID = @p0 AND t.Name = 'Cleaners'", data.SiteID).Rows(0)
            ' The site already uses schedule numbers 1 and 2, so the new schedule is expected to
            ' take 3.
            Assert.Equal(3, CInt(schedule("TimeZoneNumber")))
            Assert.Equal(New TimeSpan(6, 0, 0), CDate(schedule("TuesdayStart")).TimeOfDay)
            Dim scheduleID As Guid = CType(schedule("ID"), Guid)
            Assert.Contains(scheduleID.ToString(), created.Location)
            Assert.Contains("Cleaners", site.Get($"/Schedules/Details/{scheduleID}?siteID={data.SiteID}").Text)

            ' The tilde part moves the Tuesday start from 6:00 to 7:00, and the name changes too.
            Dim edited As Response = site.Post($"/Schedules/Details/{scheduleID}?siteID={data.SiteID}", "SiteID", data.SiteID.ToString(), "PerformSave", "true", "Name", "Night cleaners",
                                               "TimeZoneTimePeriodStarts", "2_6_0_0~2:7:0:0", "TimeZoneTimePeriodEnds", "2_6_0_0~2:9:30:0")
            ' An edit re-shows the page rather than redirecting. Success is judged by the absence
            ' of the validation summary.
            Assert.True(edited.Status = 200 AndAlso Not edited.Text.Contains("validation-summary-errors"), edited.Text)
            Assert.Equal(New TimeSpan(7, 0, 0), CDate(ReportsSchedulesSite.Query("SELECT TuesdayStart FROM Schedule WHERE TimeZone_ID = @p0", scheduleID).Rows(0)(0)).TimeOfDay)
            Assert.Equal("Night cleaners", ReportsSchedulesSite.Query("SELECT Name FROM [TimeZone] WHERE ID = @p0", scheduleID).Rows(0)(0))

            ' A plain GET, as a link or image on another page sends it, deletes nothing; the page's
            ' delete button posts with its anti-forgery token.
            Dim deleteUrl As String = $"/Schedules/Delete?siteID={data.SiteID}&scheduleID={scheduleID}"
            site.Get(deleteUrl)
            ' Deletion is a flag on the row, not a row removal, so the row is still there to read
            ' before and after.
            Assert.Equal(False, ReportsSchedulesSite.Query("SELECT Deleted FROM [TimeZone] WHERE ID = @p0", scheduleID).Rows(0)(0))
            Assert.Equal(302, site.Form(site.Get("/Schedules/Index/" & data.SiteID.ToString()), deleteUrl).Post().Status)
            Assert.Equal(True, ReportsSchedulesSite.Query("SELECT Deleted FROM [TimeZone] WHERE ID = @p0", scheduleID).Rows(0)(0))
            ' Flagged schedules no longer appear on the index page.
            Assert.DoesNotContain("Night cleaners", site.Get("/Schedules/Index/" & data.SiteID.ToString()).Text)
        End Using
        ' Saves send the door schedules (56) to the access panel and the elevator ones (57) to the
        ' lift panel, each followed by its group table (39); the delete sends 74 and 75.
        Assert.Equal({"A39", "A56", "A74", "E39", "E57", "E75"}, data.QueuedActions())
    End Sub

    ' A default off time added on the schedule page is stored and shown; deleting it removes it.
    <Fact>
    Public Sub DefaultOffTimeIsAddedAndDeleted()
        Dim data As New ReportsSchedulesSite()
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            Dim url As String = $"/Schedules/Details/{data.ScheduleID}?siteID={data.SiteID}"
            ' A lambda, so every call queries again. The off time is counted as a Schedule row of
            ' the fixture schedule, marked IsDefaultOffSchedule, with its Friday stop at 23:45.
            Dim stored As Func(Of Integer) = Function() CInt(ReportsSchedulesSite.Query("SELECT COUNT(*) FROM Schedule WHERE TimeZone_ID = @p0 AND IsDefaultOffSchedule = 1 AND FridayStop = '1900-01-01 23:45'", data.ScheduleID).Rows(0)(0))
            ' A VB statement cannot begin with New, hence Call. The form is built from the page as
            ' served, then changed: day 5 (Friday) at 23:45.
            Call New PostedForm(site, url, site.Get(url).Text).Set("defaultOffDays", "5").Set("defaultOffTimeHour", "23").Set("defaultOffTimeMinute", "45").Set("PerformSave", "true").Post()
            Assert.Equal(1, stored())
            Assert.Contains("delete Friday 23:45", site.Get(url).Text)
            ' "5:23:45:0" names the same Friday 23:45 entry, as day:hour:minute:second, for
            ' deletion.
            Call New PostedForm(site, url, site.Get(url).Text).Add("DeletedDefaultOffTimes", "5:23:45:0").Set("PerformSave", "true").Post()
            Assert.Equal(0, stored())
            Assert.DoesNotContain("delete Friday 23:45", site.Get(url).Text)
        End Using
    End Sub
End Class

''' <summary>
''' Group access levels through the site.
''' </summary>
Public Class GroupAccessLevelsTests
    <Fact>
    Public Sub AccessLevelsAreAppliedShowOnReloadAndTheirGroupDownloadIsQueued()
        Dim data As New ReportsSchedulesSite()
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            ' The schedules page reads the schedules again (as a user sees new ones there first).
            site.Get("/Schedules/Index/" & data.SiteID.ToString())
            Dim door As String = $"/GroupAccessLevels/DoorGroupAccessLevels?siteID={data.SiteID}&groupID={data.GroupID}"
            ' Before any level is applied, the reader shows "Not applicable" for this group.
            Assert.Contains("Not applicable", site.Get(door).Text)
            ' A 302 means the apply succeeded and the browser was redirected back.
            Dim applied As Response = site.Post("/GroupAccessLevels/ApplyDoorGroupAccessLevelSettings", "SelectedSiteID", data.SiteID.ToString(), "SelectedGroupID", data.GroupID.ToString(),
                                                "SelectedReaderIDs", data.ReaderID.ToString(), "SelectedTimeZoneID", data.ScheduleID.ToString())
            Assert.True(applied.Status = 302, applied.Text)
            Assert.Contains("Office hours", site.Get(door).Text)
            Assert.Equal(data.ScheduleID, ReportsSchedulesSite.Query("SELECT TimeZone_ID FROM DoorGroupAccessLevel WHERE Reader_ID = @p0 AND Group_ID = @p1", data.ReaderID, data.GroupID).Rows(0)(0))

            ' All Day is not one of the site's SiteTimeZones rows, yet it is accepted for the
            ' floor.
            Assert.Equal(302, site.Post("/GroupAccessLevels/ApplyElevatorGroupAccessLevelSettings", "SelectedSiteID", data.SiteID.ToString(), "SelectedGroupID", data.GroupID.ToString(),
                                        "SelectedFloorIDs", data.FloorID.ToString(), "SelectedTimeZoneID", Valvivio.TimeZone.AllDay.ID.ToString()).Status)
            Assert.Contains("All Day", site.Get($"/GroupAccessLevels/ElevatorGroupAccessLevels?siteID={data.SiteID}&groupID={data.GroupID}").Text)

            ' The ePlex apply uses the ePlex group and the door group's 'Stay' schedule, the one
            ' linked in DoorGroupSchedules.
            Assert.Equal(302, site.Post("/GroupAccessLevels/ApplyEPlexGroupAccessLevelSettings", "SelectedSiteID", data.SiteID.ToString(), "SelectedGroupID", data.EPlexGroupID.ToString(),
                                        "SelectedDoorGroupID", data.DoorGroupID.ToString(), "SelectedEPlexDoorIDs", data.EPlexDoorID.ToString(), "SelectedTimeZoneID", data.EPlexScheduleID.ToString()).Status)
            ' The ePlex page is addressed by the door group as well as the group.
            Assert.Contains("Stay", site.Get($"/GroupAccessLevels/EPlexGroupAccessLevels?siteID={data.SiteID}&groupID={data.EPlexGroupID}&doorGroupID={data.DoorGroupID}").Text)
        End Using
        ' All Day is stored as the ID the comms service sends as 255 (always).
        Assert.Equal(New Guid("846e966e-2400-2400-2400-2400846e966e"), ReportsSchedulesSite.Query("SELECT TimeZone_ID FROM ElevatorGroupAccessLevel WHERE Floor_ID = @p0", data.FloorID).Rows(0)(0))
        ' The ePlex apply marks the door Dirty instead of queueing a panel action.
        Assert.Equal(True, ReportsSchedulesSite.Query("SELECT Dirty FROM EPlexDoor WHERE ID = @p0", data.EPlexDoorID).Rows(0)(0))
        ' Applying levels queues only the group table (39) for each panel. No schedule downloads
        ' are queued.
        Assert.Equal({"A39", "E39"}, data.QueuedActions())
    End Sub
End Class

''' <summary>
''' The rules the report rests on: its period is entered in the chosen regional time zone and
''' the transactions (stored in UTC) are shown in it; broken date settings are refused; CSV
''' quoting.
''' </summary>
Public Class ReportRulesTests
    <Theory>
    <InlineData("UTC", "03/10/2026", "2026-03-10 20:00:00")>
    <InlineData("Asia/Tokyo", "03/11/2026", "2026-03-11 05:00:00")>
    <InlineData("Asia/Tokyo", "03/10/2026", Nothing)>
    <InlineData("America/New_York", "03/10/2026", "2026-03-10 16:00:00")>
    Public Sub PeriodAndTimesAreInTheRegionalTimeZone(zone As String, day As String, shownTime As String)
        ' The transaction is at 2026-03-10 20:00 UTC. In UTC it falls on 03/10 at 20:00. In Tokyo
        ' (UTC+9) it falls on 03/11 at 05:00, so a Tokyo 03/10 period leaves only the header line.
        ' In New York, daylight time is in force (UTC-4), so it falls at 16:00 on 03/10.
        Dim data As New ReportsSchedulesSite()
        data.AddTransaction(New Date(2026, 3, 10, 20, 0, 0), 1, "Late")
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            ' IncludeReportSettings stays false here, so csv(0) is the column header and csv(1) is
            ' the first data row.
            Dim csv As String() = site.Post("/Reports/RunCSVReport", data.ReportFields("FromDateString", day, "ToDateString", day, "SelectedRegionalTimeZone", zone)).Text.Trim().Split({vbCrLf, vbLf}, StringSplitOptions.None)
            If shownTime Is Nothing Then
                Assert.Single(csv)
            Else
                Assert.StartsWith($"""{shownTime}""", csv(1))
            End If
        End Using
    End Sub

    <Theory>
    <InlineData("FromDateString", "03/12/2026", "The start date must be before the end date.")>
    <InlineData("DateSettings", "NumberOfDays", "The number of days must be at least 1.")>
    <InlineData("FromDateString", "2026-03-10", "is not a valid date.")>
    Public Sub BrokenDateSettingsAreRefused(field As String, value As String, message As String)
        Dim data As New ReportsSchedulesSite()
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            ' The shared base is a To date of 03/11/2026 and zero days. Each case then breaks one
            ' thing: a From date after the To date, switching to NumberOfDays with the 0, or a
            ' From date not in MM/dd/yyyy.
            Dim answer As Response = site.Post("/Reports/RunCSVReport", data.ReportFields("ToDateString", "03/11/2026", "LastNumberOfDaysText", "0", field, value))
            ' A refused request answers with the HTML form and its message, not a CSV file.
            Assert.StartsWith("text/html", answer.Header("Content-Type"))
            Assert.Contains(message, answer.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CsvQuotesEveryFieldAndPutsTheSettingsFirst()
        Dim data As New ReportsSchedulesSite()
        ' The surname holds a double quote and a comma, so the CSV must quote the field and double
        ' the inner quote: "Ann O""Brien, Jr".
        data.AddTransaction(Date.UtcNow.Date.AddHours(12), 1, "O""Brien, Jr")
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            Dim csv As String() = site.Post("/Reports/RunCSVReport", data.ReportFields("IncludeReportSettings", "true", "IncludeSiteReportColumn", "false", "IncludeCredentialReportColumn", "false")).Text.Trim().Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Dim today As String = Date.UtcNow.ToString("yyyy-MM-dd")
            ' Three lines: the settings line, the header and the single row.
            Assert.Equal(3, csv.Length)
            Assert.True(csv(0).StartsWith("""") AndAlso csv(0).Contains(" - "), csv(0))
            ' With the Site and Credential columns switched off, only five columns remain, in this
            ' order.
            Assert.Equal("""Date"",""Transaction"",""Location"",""Panel"",""Person""", csv(1))
            ' The Transaction column shows the enum name for type 1, not the number.
            Assert.Equal($"""{today} 12:00:00"",""{[Enum].GetName(GetType(Valvivio.Enums.TransactionType), 1)}"",""Front door"",""Front panel"",""Ann O""""Brien, Jr""", csv(2))
        End Using
    End Sub
End Class

''' <summary>
''' Schedule periods the business layer refuses; nothing is saved then.
''' </summary>
Public Class ScheduleRulesTests
    <Theory>
    <InlineData("1_23_59_59~1:8:0:0|1_23_59_58~1:9:0:0", "1_23_59_59~1:10:0:0|1_23_59_58~1:11:0:0", "", "Time periods of a day may not overlap.")>
    <InlineData("1_23_59_59~1:10:0:0", "1_23_59_59~1:9:0:0", "", "A time period must start and end on the same day, and end after it starts.")>
    <InlineData("1_23_59_59~1:22:0:0", "1_23_59_59~2:2:0:0", "", "A time period must start and end on the same day, and end after it starts.")>
    <InlineData("", "", "3", "Please select the default off time.")>
    Public Sub InvalidPeriodsAreRefused(starts As String, ends As String, offDay As String, message As String)
        Dim data As New ReportsSchedulesSite()
        ' Start and end periods are posted as repeated fields, one per "|"-separated entry. An
        ' empty string posts none.
        Dim fields As New List(Of String) From {"SiteID", data.SiteID.ToString(), "PerformSave", "true", "Name", "Refused"}
        For Each start As String In starts.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            fields.AddRange({"TimeZoneTimePeriodStarts", start})
        Next
        For Each [end] As String In ends.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            fields.AddRange({"TimeZoneTimePeriodEnds", [end]})
        Next
        ' The off day is given with hour 0 and minute 0, and this combination is refused with
        ' "Please select the default off time."
        If offDay <> "" Then fields.AddRange({"defaultOffDays", offDay, "defaultOffTimeHour", "0", "defaultOffTimeMinute", "0"})
        Using site = WebHost.Start()
            site.SignInAs(data.UserName)
            Dim answer As Response = site.Post($"/Schedules/Create/{data.SiteID}?scheduleType=DoorSchedule", fields.ToArray())
            ' A refused save re-shows the form with status 200 instead of redirecting.
            Assert.Equal(200, answer.Status)
            Assert.Contains(message, answer.Text)
        End Using
        ' The check is scoped to this site's schedules, so a 'Refused' schedule from another run
        ' cannot affect the count.
        Assert.Equal(0, ReportsSchedulesSite.Query("SELECT ID FROM [TimeZone] WHERE Name = 'Refused' AND ID IN (SELECT TimeZone_ID FROM SiteTimeZones WHERE Site_ID = @p0)", data.SiteID).Rows.Count)
    End Sub
End Class

''' <summary>
''' A level changed by another user since it was read: the apply is retried once on the
''' database's values and the later apply wins.
''' </summary>
Public Class GroupAccessLevelRulesTests
    <Fact>
    Public Sub ConcurrentChangeIsRetriedAndTheLaterApplyWins()
        Dim data As New ReportsSchedulesSite()
        ' Both browsers post the same door, group and reader, and differ only in the schedule
        ' chosen.
        Dim apply As Func(Of WebHost, Guid, Response) = Function(browser, timeZoneID) browser.Post("/GroupAccessLevels/ApplyDoorGroupAccessLevelSettings", "SelectedSiteID", data.SiteID.ToString(),
                                                                                                   "SelectedGroupID", data.GroupID.ToString(), "SelectedReaderIDs", data.ReaderID.ToString(), "SelectedTimeZoneID", timeZoneID.ToString())
        ' Two separate hosts keep two separate sign-ins, one per user.
        Using first = WebHost.Start(), second = WebHost.Start()
            first.SignInAs(data.UserName)
            second.SignInAs(data.AddUser())
            ' Reading the schedules index first follows the same sequence as the access level test
            ' above it.
            first.Get("/Schedules/Index/" & data.SiteID.ToString())
            Dim door As String = $"/GroupAccessLevels/DoorGroupAccessLevels?siteID={data.SiteID}&groupID={data.GroupID}"
            ' The first browser reads the level while it is still unset. The second user then
            ' changes it before the first one applies.
            Assert.Contains("Not applicable", first.Get(door).Text)
            Assert.Equal(302, apply(second, data.ScheduleID).Status)
            ' The first browser's apply meets the change made since its read. It returns 200 with
            ' no validation errors rather than a redirect, and its All Day still wins.
            Dim retried As Response = apply(first, Valvivio.TimeZone.AllDay.ID)
            Assert.True(retried.Status = 200 AndAlso Not retried.Text.Contains("validation-summary-errors"), retried.Text)
            Assert.Contains("All Day", second.Get(door).Text)
        End Using
        ' The stored level is the later apply's All Day, not the second user's Office hours.
        Assert.Equal(Valvivio.TimeZone.AllDay.ID, ReportsSchedulesSite.Query("SELECT TimeZone_ID FROM DoorGroupAccessLevel WHERE Reader_ID = @p0 AND Group_ID = @p1", data.ReaderID, data.GroupID).Rows(0)(0))
    End Sub
End Class
