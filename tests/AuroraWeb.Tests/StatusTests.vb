Imports System.Threading

''' <summary>
''' The report test site (an access panel with door 1, a lift panel with floor 1 of a bank) plus the
''' status roles, panels online, and an E-Plex door group with a lock its gateway reaches and one
''' it does not. Answer() starts what the comms service and the E-Plex gateway do with the web's
''' commands: each command row is taken, and the device's new state and its transaction are
''' written back.
''' </summary>
Public Class StatusSite
    Implements IDisposable

    ''' <summary>
    ''' Supplies the site, panels, door, floor, bank, schedule and user that every test here draws
    ''' its IDs from.
    ''' </summary>
    Public ReadOnly Data As New ReportsSchedulesSite()
    ''' <summary>
    ''' New IDs for each instance, so each StatusSite has its own door group and two locks; LockID
    ''' is the only lock AnswerCommands answers.
    ''' </summary>
    Public ReadOnly DoorGroupID As Guid = Guid.NewGuid()
    Public ReadOnly LockID As Guid = Guid.NewGuid()
    Public ReadOnly UnreachedLockID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Set only by Answer, so it stays Nothing when a test never calls it; Dispose allows for that.
    ''' </summary>
    Private _answering As Thread
    ''' <summary>
    ''' Raised by Dispose and read once per pass of AnswerCommands, so the thread ends only after
    ''' finishing its current pass and sleep.
    ''' </summary>
    Private _stop As Boolean

    ''' <summary>
    ''' With no roles the user gets all six status roles; roles that are passed replace that set
    ''' rather than add to it, which is how the refusal tests take one away.
    ''' </summary>
    Public Sub New(ParamArray roles As String())
        For Each role As String In If(roles.Length = 0, {"View-DoorStatus", "View-FloorStatus", "View-OnlineTransactions", "CanArm", "CanDisarm", "CanPulse"}, roles)
            ReportsSchedulesSite.Execute("INSERT INTO ValvivioPrincipalRoles (Principal_ID, RoleName) VALUES (@p0, @p1)", Data.UserID, role)
        Next
        ' Both panels get a row with Status 0, but door 1 and floor 1 get none, so until a state
        ' is written the door page shows Unknown.
        For Each panel As Guid In {Data.PanelID, Data.ElevatorPanelID}
            ReportsSchedulesSite.Execute("INSERT INTO DeviceStatus (Device_ID, Status) VALUES (@p0, 0)", panel)
        Next
        ReportsSchedulesSite.Execute("INSERT INTO DoorGroup (ID, Site_ID, Name) VALUES (@p0, @p1, 'Wing')", DoorGroupID, Data.SiteID)
        ' Room 101 has a gateway and is the lock AnswerCommands confirms; Room 102 has HasGateway
        ' 0, and the tests expect no command row for it.
        ReportsSchedulesSite.Execute("INSERT INTO EPlexDoor (ID, Site_ID, Name, DoorGroup_ID, Number, HasGateway, UnlockTime) VALUES (@p0, @p1, 'Room 101', @p2, 1, 1, 0)", LockID, Data.SiteID, DoorGroupID)
        ReportsSchedulesSite.Execute("INSERT INTO EPlexDoor (ID, Site_ID, Name, DoorGroup_ID, Number, HasGateway) VALUES (@p0, @p1, 'Room 102', @p2, 2, 0)", UnreachedLockID, Data.SiteID, DoorGroupID)
    End Sub

    ''' <summary>
    ''' Tests call this after any first page view and before the control action; tests that leave it
    ''' out keep commands unanswered, as the pending test needs. Dispose joins only the thread from
    ''' the latest call.
    ''' </summary>
    Public Sub Answer()
        _answering = New Thread(AddressOf AnswerCommands) With {.IsBackground = True}
        _answering.Start()
    End Sub

    Private Sub AnswerCommands()
        Do Until _stop
            ' Only this site's rows still at Status 1 for door states 0 to 4, floors 84 and 85 and
            ' lockdown 90; reads (actions 5 and 6) are left as they are.
            For Each command As DataRow In ReportsSchedulesSite.Query("SELECT * FROM ServerPackage WHERE Site_ID = @p0 AND Status = 1 AND RequestedAction IN (0, 1, 2, 3, 4, 84, 85, 90)", Data.SiteID).Rows
                ' Marked 10 before answering, so the next pass does not answer the same row again.
                ReportsSchedulesSite.Execute("UPDATE ServerPackage SET Status = 10 WHERE ID = @p0", command("ID"))
                Dim action As Integer = CInt(command("RequestedAction"))
                ' Floor commands carry no MemoryLocation; a null is read as 0, and their floor
                ' number comes from MemoryAmount instead.
                Dim location As Integer = CInt(If(IsDBNull(command("MemoryLocation")), "0", command("MemoryLocation")))
                ' Checked before the Select because a timed unlock is also action 1: at 1776
                ' (0x6F0) Case 0 To 4 would report device 1776 - 768 = 1008. Here 1776 gives door
                ' (1776 - 1776) \ 2 + 1 = 1 and 1536 gives floor (1536 - 1536) \ 2 + 1 = 1, two
                ' locations per device.
                If action = 1 AndAlso location >= &H600 Then ' timed unlock words: floors from 0x600, doors from 0x6F0
                    Dim door As Boolean = location >= &H6F0
                    ' Both kinds of timed unlock report state 2 with transaction 22, on the panel
                    ' that owns the device.
                    Report(If(door, Data.PanelID, Data.ElevatorPanelID), (location - If(door, &H6F0, &H600)) \ 2 + 1, If(door, Data.DoorID, Data.FloorID), 2, 22)
                    Continue For
                End If
                Select Case action
                    Case 0 To 4 ' door states from 0x301: door 1 at 769
                        ' Actions 0 and 3 (lock, lock all) report state 1 and transaction 11; 1, 2
                        ' and 4 report state 2 and 12, so a pulse leaves the door shown unlocked.
                        ' Location 769 gives device 769 - 768 = 1.
                        Report(Data.PanelID, location - 768, Data.DoorID, If(action = 0 OrElse action = 3, 1, 2), If(action = 0 OrElse action = 3, 11, 12))
                    Case 84, 85 ' the floor number in MemoryAmount
                        ' Secure (84) reports state 1 and transaction 58, unsecure (85) state 2
                        ' and 59.
                        Report(Data.ElevatorPanelID, CInt(command("MemoryAmount")), Data.FloorID, If(action = 84, 1, 2), If(action = 84, 58, 59))
                    Case 90
                        ' Lockdown changes only the access panel's state; no transaction row is
                        ' written for it.
                        SetArmedStatus(Data.PanelID, 2)
                End Select
            Next
            ' Only LockID's rows are taken, so commands for the unreached lock would stay at
            ' Status 1 and never be confirmed.
            For Each command As DataRow In ReportsSchedulesSite.Query("SELECT * FROM EPlexCommand WHERE EPlexDoor_ID = @p0 AND Status = 1", LockID).Rows
                ReportsSchedulesSite.Execute("UPDATE EPlexCommand SET Status = 10 WHERE ID = @p0", command("ID"))
                ' Command 1 sets state 2; every other command, such as sync (3), clock (4) and
                ' lockdown (5), sets state 1.
                SetArmedStatus(LockID, If(CInt(command("Command")) = 1, 2, 1))
                ' The confirmation names the lock through AccessType_ID and Location rather than
                ' through a panel and device number.
                ReportsSchedulesSite.Execute("INSERT INTO Alarm (ID, Type, [DateTime], Site_ID, TransType, AccessType_ID, Location) VALUES (NEWID(), 1, @p0, @p1, 12, @p2, 'Room 101')", Date.UtcNow, Data.SiteID, LockID)
            Next
            Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>
    ''' Writes the state first and the transaction second, so a reader that finds the transaction
    ''' also finds the new state.
    ''' </summary>
    Private Sub Report(panelID As Guid, deviceNumber As Integer, deviceID As Guid, armedStatus As Integer, transactionType As Integer)
        SetArmedStatus(deviceID, armedStatus)
        ReportsSchedulesSite.Execute("INSERT INTO Alarm (ID, Type, [DateTime], Site_ID, Panel_ID, TransType, Device_Number) VALUES (NEWID(), 1, @p0, @p1, @p2, @p3, @p4)", Date.UtcNow, Data.SiteID, panelID, transactionType, deviceNumber)
    End Sub

    ''' <summary>
    ''' Delete then insert leaves one status row per device whether or not one existed. The Object
    ''' parameter lets a test pass DBNull for an unset ArmedStatus; Status is always written as 0.
    ''' </summary>
    Public Sub SetArmedStatus(deviceID As Guid, armedStatus As Object)
        ReportsSchedulesSite.Execute("DELETE FROM DeviceStatus WHERE Device_ID = @p0", deviceID)
        ReportsSchedulesSite.Execute("INSERT INTO DeviceStatus (Device_ID, Status, ArmedStatus) VALUES (@p0, 0, @p1)", deviceID, armedStatus)
    End Sub

    ''' <summary>
    ''' The command rows queued for a panel, oldest first: "action location amount package-bytes".
    ''' </summary>
    Public Function Packages(panelID As Guid) As List(Of String)
        ' A null column gives an empty string, which the Where drops, so "84 1" is action 84 with
        ' amount 1 and no location or package. Package characters become their codes joined by
        ' dots: eight door bytes of 0 give "3 769 8 0.0.0.0.0.0.0.0".
        Return (From row As DataRow In ReportsSchedulesSite.Query("SELECT RequestedAction, MemoryLocation, MemoryAmount, Package FROM ServerPackage WHERE Panel_ID = @p0 ORDER BY DateCreated", panelID).Rows
                Select String.Join(" ", {row("RequestedAction").ToString(), row("MemoryLocation").ToString(), row("MemoryAmount").ToString(), String.Join(".", row("Package").ToString().Select(Function(c) AscW(c)))}.Where(Function(part) part <> ""))).ToList()
    End Function

    ''' <summary>
    ''' A control action of the status pages on the site's door 1, floor 1 or a lock (doorID), each
    ''' action taking the IDs it needs from the query.
    ''' </summary>
    Public Function Control(site As WebHost, action As String, Optional query As String = "", Optional doorID As Guid? = Nothing) As Response
        ' The query argument is appended as it stands, so it must begin with &. doorID falls back
        ' to Data.DoorID, and a new Guid gives a door the site does not know.
        Return site.Get($"/Status/{action}?siteID={Data.SiteID}&panelID={Data.PanelID}&doorID={If(doorID, Data.DoorID)}&bankID={Data.BankID}&floorID={Data.FloorID}&doorGroupID={DoorGroupID}&refreshTimer=0{query}")
    End Function

    Public Function LockCommands() As List(Of String)
        ' Labels the locks 101 and 102; Trim drops the trailing space left by a null Value, giving
        ' "101 0". With no rows the list is empty, and the tests' String.Join gives "".
        Return (From row As DataRow In ReportsSchedulesSite.Query("SELECT EPlexDoor_ID, Command, Value FROM EPlexCommand WHERE EPlexDoor_ID IN (@p0, @p1) ORDER BY DateCreated", LockID, UnreachedLockID).Rows
                Select $"{If(CType(row("EPlexDoor_ID"), Guid) = LockID, "101", "102")} {row("Command")} {row("Value")}".Trim()).ToList()
    End Function

    ''' <summary>
    ''' Join waits out the current pass and its 200 ms sleep; the ?. covers tests that never called
    ''' Answer.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _stop = True
        _answering?.Join()
    End Sub
End Class

''' <summary>
''' Door, E-Plex, floor, live transaction and lockdown status through the site, with the service's answers as the comms service and gateway write them.
''' </summary>
Public Class StatusTests
    ''' <summary>
    ''' Appears in a control's redirect Location when no transaction came back; the answered tests
    ''' assert that it is absent.
    ''' </summary>
    Private Const Pending As String = "The request has been sent and is pending."

    <Fact>
    Public Sub DoorIsUnlockedFromItsPageAndShowsTheStateTheServiceWritesBack()
        ' StatusSite is listed first in the Using, so WebHost is disposed before the answering
        ' thread is stopped.
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            Assert.Contains("Door status", site.Get("/Status/Index").Text)
            Dim page As String = status.Control(site, "DoorStatus").Text
            Assert.True(page.Contains("Front door") AndAlso page.Contains("Unknown"), page)
            status.Answer()
            Dim unlocked As Response = status.Control(site, "UnlockDoor")
            Assert.Equal(302, unlocked.Status)
            ' Answer was started just before, so the thread's transaction arrives and the redirect
            ' carries no pending message.
            Assert.DoesNotContain(Pending, unlocked.Location)
            ' The first view had the doors read (5); the unlock writes door 1's byte and reads again.
            Dim packages As List(Of String) = status.Packages(status.Data.PanelID)
            ' The status read: action 5 over eight doors from location 769.
            Assert.Equal("5 769 8", packages(0))
            ' The last two rows are the one-byte unlock write and the read after it; any rows
            ' between them and the first read are not checked.
            Assert.Equal({"1 769 1 1", "5 769 8"}, packages.Skip(packages.Count - 2))
            Assert.Contains("Unlocked", site.Get(unlocked.Location).Text)
            ' The page's timed refresh posts its form as AJAX and gets the door table alone.
            Dim refreshed As String = site.Send("POST", "/Status/DoorStatus", Text.Encoding.UTF8.GetBytes($"SelectedSiteID={status.Data.SiteID}&SelectedPanelID={status.Data.PanelID}&RefreshTimer=5"),
                                                {"Content-Type", "application/x-www-form-urlencoded", "X-Requested-With", "XMLHttpRequest"}).Text
            ' The X-Requested-With header marks the request as AJAX; the answer must hold the
            ' updated row but not a whole page.
            Assert.True(refreshed.Contains("<td>Unlocked</td>") AndAlso Not refreshed.Contains("<html"), refreshed)
        End Using
    End Sub

    <Fact>
    Public Sub EPlexLockIsLockedFromItsPageThroughItsGateway()
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            Dim page As String = status.Control(site, "EPlexDoorStatus").Text
            ' Room 101 is listed, and the page is expected to show No gateway for Room 102.
            Assert.True(page.Contains("Room 101") AndAlso page.Contains("No gateway"), page)
            status.Answer()
            Dim locked As Response = status.Control(site, "LockEPlexDoor", doorID:=status.LockID)
            Assert.DoesNotContain(Pending, locked.Location)
            ' Command 0 with a null Value, so only the label and command remain.
            Assert.Equal({"101 0"}, status.LockCommands())
            Assert.Contains("Locked", site.Get(locked.Location).Text)
        End Using
    End Sub

    <Fact>
    Public Sub FloorIsSecuredFromItsPage()
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            Assert.Contains("Lobby", status.Control(site, "FloorStatus").Text)
            status.Answer()
            Dim secured As Response = status.Control(site, "SecureFloor")
            Assert.DoesNotContain(Pending, secured.Location)
            ' A floor read (action 6, five bytes from 918) comes before and after the secure
            ' command; the first read is from the FloorStatus view.
            Assert.Equal({"6 918 5", "84 1", "6 918 5"}, status.Packages(status.Data.ElevatorPanelID))
            Assert.Contains("Secured", site.Get(secured.Location).Text)
        End Using
    End Sub

    <Fact>
    Public Sub LiveTransactionsShowWhatArrivesAfterTheFirstViewWithDetails()
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            ' Five minutes old, so it comes before the first view and must not appear in the live
            ' list.
            status.Data.AddTransaction(Date.UtcNow.AddMinutes(-5), 2, "Before")
            Assert.Equal(200, site.Get("/Status/OnlineTransactions?siteID=" & status.Data.SiteID.ToString()).Status)
            ' One second ahead of now, so its time is later than the first view's.
            status.Data.AddTransaction(Date.UtcNow.AddSeconds(1), 2, "After")
            Dim live As String = site.Send("POST", "/Status/OnlineTransactions", Text.Encoding.UTF8.GetBytes("SelectedSiteID=" & status.Data.SiteID.ToString()),
                                           {"Content-Type", "application/x-www-form-urlencoded", "X-Requested-With", "XMLHttpRequest"}).Text
            Assert.True(live.Contains("Ann After") AndAlso Not live.Contains("Before"), live)
            ' The After transaction, which gets a person attached and its details opened.
            Dim id As Guid = CType(ReportsSchedulesSite.Query("SELECT ID FROM Alarm WHERE Site_ID = @p0 AND Surname = 'After'", status.Data.SiteID).Rows(0)(0), Guid)
            ' The transaction's person, on the user's site, was not opened before: the details link to them.
            Dim personID As Guid = Guid.NewGuid()
            ReportsSchedulesSite.Execute("INSERT INTO Person (ID, GivenName, Surname, PersonType_ID) VALUES (@p0, 'Ann', 'After', @p1)", personID, PeopleSite.EmployeeTypeID)
            ReportsSchedulesSite.Execute("INSERT INTO PersonSettingsBySite (Person_ID, Site_ID, IntrusionUserNumber) VALUES (@p0, @p1, 0)", personID, status.Data.SiteID)
            ReportsSchedulesSite.Execute("UPDATE Alarm SET Person_ID = @p0 WHERE ID = @p1", personID, id)
            Dim details As String = site.Get("/Status/ViewTransactionDetails?transID=" & id.ToString()).Text
            Assert.True(details.Contains("AccessDenied") AndAlso details.Contains("Front door"), details)
            Assert.Contains($"href=""/People/Details/{personID}""", details)
        End Using
    End Sub

    <Fact>
    Public Sub LockdownQueuesThePanelAndLockAndShowsTheirState()
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            status.Answer()
            ' SelectedTab is sent with its #, while the refresh below sends the tab URL-encoded as
            ' %23.
            Dim page As String = site.Post("/Status/LockDown", "EnableLockdown", "true", "SelectedTab", "#acu-tab", "SelectedSiteID", status.Data.SiteID.ToString(),
                                           "SelectedPanelIDs", status.Data.PanelID.ToString(), "SelectedEPlexDoorIDs", status.LockID.ToString()).Text
            ' Lockdown queues action 90 alone, with no read after it.
            Assert.Equal({"90"}, status.Packages(status.Data.PanelID))
            ' Lock command 5 with Value 4; AnswerCommands confirms it with state 1.
            Assert.Equal({"101 5 4"}, status.LockCommands())
            Assert.True(page.Contains("LockedDown") AndAlso page.Contains("LockingDown") AndAlso Not page.Contains(Pending), page)
            Assert.Contains("<td>Room 101</td>", site.Get($"/Status/RefreshLockdown?siteID={status.Data.SiteID}&selectedTab=%23eplex-tab").Text)
        End Using
    End Sub

    ''' <summary>
    ''' No page is viewed first, so each action leaves exactly its command and one read: door
    ''' actions read the access panel (5), floor actions the lift panel (6). The timed value 300 is
    ''' expected as 44.1 (44 + 1 × 256), and 30 as 30.0.
    ''' </summary>
    <Theory>
    <InlineData("LockDoor", "", "0 769 1 0", "5 769 8")>
    <InlineData("UnlockDoor", "", "1 769 1 1", "5 769 8")>
    <InlineData("PulseDoor", "", "2 769 1 2", "5 769 8")>
    <InlineData("LockAllPanelDoors", "", "3 769 8 0.0.0.0.0.0.0.0", "5 769 8")>
    <InlineData("UnlockAllPanelDoors", "", "4 769 8 1.1.1.1.1.1.1.1", "5 769 8")>
    <InlineData("DoorTimedUnlock", "&timedUnlockValue=300", "1 1776 2 44.1", "5 769 8")>
    <InlineData("DoorRevertToTimeZoneAssigned", "&scheduleOn=1", "1 769 1 1", "5 769 8")>
    <InlineData("DoorRevertToTimeZoneAssigned", "&scheduleOn=0", "0 769 1 0", "5 769 8")>
    <InlineData("SecureFloor", "", "84 1", "6 918 5")>
    <InlineData("UnsecureFloor", "", "85 1", "6 918 5")>
    <InlineData("FloorTimedUnlock", "&timedUnlockValue=30", "1 1536 2 30.0", "6 918 5")>
    <InlineData("SecureAllBankFloors", "", "84 1", "6 918 5")>
    <InlineData("UnsecureAllBankFloors", "", "85 1", "6 918 5")>
    Public Sub DoorOrFloorCommandIsWrittenThenTheStatusRead(action As String, query As String, expected As String, statusRead As String)
        Using status As New StatusSite(), site = WebHost.Start()
            ' Door 1 follows the site's schedule, which is on at its panel when the query says so.
            ReportsSchedulesSite.Execute("UPDATE Door SET TimeZone_ID = @p0 WHERE ID = @p1", status.Data.ScheduleID, status.Data.DoorID)
            ' Status is 1 only for the scheduleOn=1 row and 0 for every other row; with the
            ' schedule on, reverting writes an unlock (action 1), otherwise a lock (0).
            ReportsSchedulesSite.Execute("INSERT INTO TimeZoneStatus (Panel_ID, TimeZone_ID, Status) VALUES (@p0, @p1, @p2)", status.Data.PanelID, status.Data.ScheduleID, If(query.EndsWith("=1"), 1, 0))
            site.SignInAs(status.Data.UserName)
            status.Answer()
            Assert.DoesNotContain(Pending, status.Control(site, action, query).Location)
            ' The expected read picks the panel: 5 means the access panel, 6 the lift panel.
            Assert.Equal({expected, statusRead}, status.Packages(If(statusRead.StartsWith("5"), status.Data.PanelID, status.Data.ElevatorPanelID)))
        End Using
    End Sub

    ''' <summary>
    ''' Only Room 101 ever gets a row: the group unlock also queues for 101 alone, and the unreached
    ''' case gives an empty list.
    ''' </summary>
    <Theory>
    <InlineData("LockEPlexDoor", "", True, "101 0")>
    <InlineData("UnlockEPlexDoor", "", True, "101 1")>
    <InlineData("PulseEPlexDoor", "", True, "101 2")>
    <InlineData("SynchronizeEPlexDoor", "&fullSync=true", True, "101 3 1")>
    <InlineData("SynchronizeEPlexDoorClock", "", True, "101 4")>
    <InlineData("UnlockAllDoorGroupEPlexDoors", "", True, "101 1")>
    <InlineData("LockEPlexDoor", "", False, "")>
    Public Sub EPlexCommandIsQueuedOnlyForALockAGatewayReaches(action As String, query As String, reached As Boolean, expected As String)
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            status.Answer()
            status.Control(site, action, query, If(reached, status.LockID, status.UnreachedLockID))
            Assert.Equal(expected, String.Join(",", status.LockCommands()))
        End Using
    End Sub

    ' A door group counts as done once every lock its gateway reaches has confirmed.
    <Theory>
    <InlineData("LockAllDoorGroupEPlexDoors")>
    <InlineData("UnlockAllDoorGroupEPlexDoors")>
    Public Sub DoorGroupCommandIsDoneOnceEveryReachedLockConfirms(action As String)
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            status.Answer()
            ' Only Room 101 is reached and answered, so its single confirmation must be enough to
            ' end the wait.
            Assert.DoesNotContain(Pending, status.Control(site, action).Location)
        End Using
    End Sub

    <Theory>
    <InlineData("DoorStatus", -1, "Unknown")>
    <InlineData("DoorStatus", 1, "Locked")>
    <InlineData("DoorStatus", 2, "Unlocked")>
    <InlineData("FloorStatus", 1, "Secured")>
    <InlineData("FloorStatus", 2, "Unsecured")>
    Public Sub PagesShowTheArmedStatusTheServiceWrote(page As String, armedStatus As Integer, expected As String)
        Using status As New StatusSite(), site = WebHost.Start()
            Dim floors As Boolean = page = "FloorStatus"
            ' -1 writes DBNull, the unset state a door has before any answer; Answer never runs,
            ' so the page shows exactly this state.
            status.SetArmedStatus(If(floors, status.Data.FloorID, status.Data.DoorID), If(armedStatus < 0, CObj(DBNull.Value), armedStatus))
            site.SignInAs(status.Data.UserName)
            Dim text As String = status.Control(site, page).Text
            Assert.True(text.Contains($"<td>{expected}</td>"), text)
        End Using
    End Sub

    <Fact>
    Public Sub CommandWithoutADeviceTransactionIsReportedPending()
        Using status As New StatusSite(), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            ' Answer is never started, so no transaction arrives and the redirect reports pending,
            ' yet the command and its read are still queued.
            Assert.Contains(Pending, status.Control(site, "LockDoor").Location)
            Assert.Equal({"0 769 1 0", "5 769 8"}, status.Packages(status.Data.PanelID))
            ' A door removed from the panel since the page loaded gets a message, not an error page.
            Assert.Contains("missing", status.Control(site, "LockDoor", "", Guid.NewGuid()).Location)
        End Using
    End Sub

    ''' <summary>
    ''' Each action is paired with roles lacking one of the six defaults: UnlockDoor without
    ''' CanDisarm, LockDoor without CanArm, PulseDoor without CanPulse, LockDoor without
    ''' View-DoorStatus, UnsecureFloor without CanDisarm.
    ''' </summary>
    <Theory>
    <InlineData("View-DoorStatus,CanArm,CanPulse", "UnlockDoor")>
    <InlineData("View-DoorStatus,CanDisarm", "LockDoor")>
    <InlineData("View-DoorStatus,CanArm,CanDisarm", "PulseDoor")>
    <InlineData("CanArm,CanDisarm,CanPulse", "LockDoor")>
    <InlineData("View-FloorStatus,CanArm", "UnsecureFloor")>
    Public Sub ControlWithoutItsRoleIsRefusedAndSendsNothing(roles As String, action As String)
        Using status As New StatusSite(roles.Split(","c)), site = WebHost.Start()
            site.SignInAs(status.Data.UserName)
            Assert.Contains("/Home/NoPermission", status.Control(site, action).Location)
            ' No page is viewed first, so any row on either panel, even a read, would have come
            ' from the refused action.
            Assert.Empty(status.Packages(status.Data.PanelID).Concat(status.Packages(status.Data.ElevatorPanelID)))
        End Using
    End Sub
End Class
