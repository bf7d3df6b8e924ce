' The panel jobs through the service's own classes, against the SQL Server stand-in
' (SQLSERVER_PORT, schema loaded) and one panel stand-in for the class.
Public Class PanelJobTests
    Implements IClassFixture(Of PanelStandInProcess), IDisposable

    Private Const Unlock5Minutes As String = ChrW(5) & ChrW(0)
    Private ReadOnly standIn As PanelStandInProcess
    Private ReadOnly comms As Comms
    Private ReadOnly site As Guid = Guid.NewGuid()
    Private ReadOnly credential As Guid = Guid.NewGuid()
    Private ReadOnly person As Guid = Guid.NewGuid()
    Private ReadOnly door As Guid = Guid.NewGuid()
    Private ReadOnly originalConnection As String = ConfigurationManager.ConnectionStrings("Valvivio").ConnectionString

    Public Sub New(standIn As PanelStandInProcess)
        Me.standIn = standIn
        SetConnectionString(StandInConnection)
        ' As a Process thread starts.
        SharedValues.Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        SharedValues.NICCheckInactive = False
        comms = New Comms(Enums.CommsType.Regular)
        Execute("INSERT INTO Site (ID, Name, CustomID) VALUES (@p0, 'Test site', 'T1') " &
                "INSERT INTO Person (ID, GivenName, Surname) VALUES (@p1, 'Ada', 'Lovelace') " &
                "INSERT INTO Credential (ID, Number, HexNumber, PIN) VALUES (@p2, @p3, @p4, 4321) " &
                "INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES (@p1, @p2) " &
                "INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, CredentialNumber) VALUES (@p2, @p0, 1)",
                site, person, credential, credential.ToString("N").Substring(0, 8), CardHex)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Execute("UPDATE Panel SET Deleted = 1 WHERE Site_ID = @p0 DELETE FROM ServerPackage WHERE Site_ID = @p0", site)
        comms.StopTimers()
        SetConnectionString(originalConnection)
    End Sub

    ' A first start registers this machine as a comms server, writes system transaction 15 and
    ' keeps its SoftwareConnections row fresh every 10 s; the stop writes 16 and removes the row.
    <Fact>
    Public Sub CommsServer_RegistersItselfKeepsPresenceAndSignsOff()
        comms.StopTimers()
        Execute("DELETE FROM CommunicationServers WHERE Name = @p0 DELETE FROM SoftwareConnections WHERE MachineName = @p0", Environment.MachineName)
        ' The rows of this start, to the second, come after those of the fixture's own start.
        Thread.Sleep(1100)
        Dim now As Date = Date.UtcNow
        Dim since As Date = now.AddTicks(-(now.Ticks Mod TimeSpan.TicksPerSecond))
        Dim lastSeen As Func(Of Object) = Function() Scalar("SELECT LastSeen FROM SoftwareConnections WHERE MachineName = @p0 AND SoftwareName = 'JallaTra'", Environment.MachineName)
        SetField(GetType(MainLoop), "CommsObj", Nothing)
        Dim loopThread As New Thread(Sub() MainLoop.StartComms(175, Enums.CommsType.Regular)) With {.IsBackground = True}
        loopThread.Start()
        Try
            Dim first As Object = WaitFor(Function() lastSeen(), 20000)
            Dim refreshed As Object = WaitFor(Function() If(lastSeen() > first, True, Nothing), 15000)

            Assert.NotNull(refreshed)
            Assert.Equal(3001, Scalar("SELECT ListenPort FROM CommunicationServers WHERE Name = @p0", Environment.MachineName))
            Assert.Equal(1, Scalar("SELECT COUNT(*) FROM SystemTransaction WHERE Type = 15 AND ObjectType = 'Comms' AND TransactionDate >= @p0", since))
        Finally
            MainLoop.StopComms()
            loopThread.Join(10000)
            SetField(GetType(MainLoop), "CommsObj", Nothing)
        End Try
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM SystemTransaction WHERE Type = 16 AND TransactionDate >= @p0", since))
        Assert.Null(lastSeen())
    End Sub

    ' An answered poll stamps LastPolled; a silent panel raises 99 at the 10th missed poll, 98
    ' and Status 2 at the 20th, and 97 when it answers again.
    <Fact>
    Public Sub StatusPolling_MarksSilentPanelOfflineAndBackOnline()
        Dim panel As Guid = AddPanel("1200002")
        Tranactions.GetTrans(LoadPanels(comms, site))
        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastPolled FROM DeviceStatus WHERE Device_ID = @p0", panel))

        Execute("UPDATE Panel SET CommsPort = @p1 WHERE ID = @p0", panel, FreePort())
        For poll As Integer = 1 To 20
            Tranactions.GetTrans(LoadPanels(comms, site))
        Next
        Assert.Equal("2|20", String.Join("|", Rows("SELECT Status, CommsErrorCount FROM DeviceStatus WHERE Device_ID = @p0", panel)))
        Assert.Equal("99|98", String.Join("|", Rows("SELECT TransType FROM Alarm WHERE Panel_ID = @p0 AND Type = 1 AND DeviceType = 6 ORDER BY TransType DESC", panel)))

        ' Lost panels are tried again every 4 minutes (NICCheckInactive).
        Execute("UPDATE Panel SET CommsPort = @p1 WHERE ID = @p0", panel, standIn.Port)
        SharedValues.NICCheckInactive = True
        Tranactions.GetTrans(LoadPanels(comms, site))
        Assert.Equal(New Object() {0, DBNull.Value}, Rows("SELECT Status, CommsErrorCount FROM DeviceStatus WHERE Device_ID = @p0", panel))
        Assert.Equal(3, Scalar("SELECT COUNT(*) FROM Alarm WHERE Panel_ID = @p0 AND TransType IN (97, 98, 99)", panel))
    End Sub

    ' The thresholds are exact counts of missed polls in a row: an answer after fewer than 20
    ' clears the count without an alarm, and a panel in recovery (Status 3) is not counted.
    <Theory>
    <InlineData(9, 0, False, 99, 0, 10)>
    <InlineData(15, 0, True, 0, 0, 0)>
    <InlineData(19, 0, False, 98, 2, 20)>
    <InlineData(5, 3, False, 0, 3, 5)>
    Public Sub StatusPolling_CountsMissedPollsToThresholds(missed As Integer, status As Integer, answers As Boolean, alarm As Integer, expectedStatus As Integer, expectedMissed As Integer)
        Dim panel As Guid = AddPanel("1200002", port:=If(answers, standIn.Port, FreePort()), status:=status)
        Execute("UPDATE DeviceStatus SET CommsErrorCount = @p1 WHERE Device_ID = @p0", panel, missed)

        Tranactions.GetTrans(LoadPanels(comms, site))

        Assert.Equal(expectedStatus, Scalar("SELECT Status FROM DeviceStatus WHERE Device_ID = @p0", panel))
        Dim count As Object = Scalar("SELECT CommsErrorCount FROM DeviceStatus WHERE Device_ID = @p0", panel)
        Assert.Equal(expectedMissed, If(IsDBNull(count), 0, count))
        Assert.Equal(If(alarm = 0, Nothing, CObj(alarm)), Scalar("SELECT TransType FROM Alarm WHERE Panel_ID = @p0", panel))
    End Sub

    ' The transactions and alarms a panel reports are stored as Alarm rows (type 2 and 1) with
    ' reader, door, person and credential resolved, acknowledged so the panel drops them, and a
    ' "memory cleared" event (71) queues the resync of the panel.
    <Fact>
    Public Sub Collection_StoresAcknowledgesAndFollowsUp()
        Dim panel As Guid = AddPanel("1200003")
        AddDoor(panel)
        standIn.Send($"trans 1200003 1 2 1 {CardHex} {credential}", "1200003 trans queued")
        standIn.Send("trans 1200003 6 71 0", "1200003 trans queued")
        standIn.Send("alarm 1200003 2 40 1", "1200003 alarm queued")

        Tranactions.GetTrans(LoadPanels(comms, site))

        Assert.Equal({"1", "31", "", "", "Main door", "2", "26", person.ToString(), credential.ToString(), "Main door (In)"},
                     Rows("SELECT Type, TransType, Person_ID, Credential_ID, Location FROM Alarm WHERE Panel_ID = @p0 AND TransType IN (26, 31) ORDER BY Type", panel).Select(Function(value) value.ToString()))
        Assert.Equal(3, Scalar("SELECT COUNT(*) FROM Alarm WHERE Panel_ID = @p0", panel))
        Assert.Contains("transaction ack 0x95 -> 2 record(s) removed", standIn.Log)
        Assert.Contains("alarm ack 0x51 -> 1 record(s) removed", standIn.Log)
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM ServerPackage WHERE Panel_ID = @p0 AND RequestedAction = 9 AND MemoryLocation = '32865'", panel))
    End Sub

    ' A door-locked or door-unlocked event stores the lock state with no reason beside it.
    <Fact>
    Public Sub DeviceStatus_StoresALockStateGivenWithoutAReason()
        AddDoor(AddPanel("1200006"))
        Status.UpdateDeviceStatus(door, 0, -1, 2)
        Assert.Equal(2, Scalar("SELECT ArmedStatus FROM DeviceStatus WHERE Device_ID = @p0", door))
    End Sub

    ' A queued door unlock and card download run against the panel: the bytes land in its
    ' memory and card list, the door gets its timed unlock, and both packages are done (10).
    <Fact>
    Public Sub CommandQueue_UnlocksDoorAndDownloadsCard()
        Dim panel As Guid = AddPanel("1200004")
        AddDoor(panel)
        Dim unlock As Guid = Queue(panel, 1, Unlock5Minutes, "1776", 0)
        Dim card As Guid = Queue(panel, 49, "U", credential.ToString(), Nothing)

        PackageProcessing.ProcessPackage(comms, LoadPanels(comms, site), "127.0.0.1", site)

        Assert.Equal({10, 10}, {PackageStatus(unlock), PackageStatus(card)})
        Dim timedUnlock As Date = Scalar("SELECT TimedUnlock FROM DeviceStatus WHERE Device_ID = @p0", door)
        Assert.InRange(timedUnlock, Date.UtcNow.AddMinutes(4), Date.UtcNow.AddMinutes(6))
        standIn.Send("dump", "1200004 queued:")
        Assert.Contains("1200004 bank 0 0x06F0: 0500", standIn.Log)
        Assert.Contains($"1200004 card 00000000{CardHex}0010E1", standIn.Log)

        ' 261 minutes: high byte 1, low byte 5 read as "105" hex, not "15".
        Queue(panel, 1, ChrW(5) & ChrW(1), "1776", 0)
        PackageProcessing.ProcessPackage(comms, LoadPanels(comms, site), "127.0.0.1", site)
        Assert.InRange(CDate(Scalar("SELECT TimedUnlock FROM DeviceStatus WHERE Device_ID = @p0", door)), Date.UtcNow.AddMinutes(260), Date.UtcNow.AddMinutes(262))
    End Sub

    ' A batch card saved through the web's business layer (Valvivio) is packed as the panel holds it
    ' (Aurora: batch 12 hex from bit 20), so a transaction that carries only that number names its
    ' person, and the card is downloaded in 17-byte mode.
    <Fact>
    Public Sub CommandQueue_DownloadsCardSavedOnTheWeb()
        Dim panel As Guid = AddPanel("1200003")
        Dim owner As New Valvivio.Person() With {.GivenName = "Grace", .Surname = "Hopper"}
        Dim card As Valvivio.Credential = owner.Credentials.Create(Valvivio.Enums.CredentialType.Aurora, Nothing)
        card.CardNumber = Valvivio.Credential.ConstructCardNumber(card.Type, Nothing, "12", "3456")
        card.AddToSite(New Valvivio.Site() With {.ID = site})
        owner.Save()
        standIn.Send("trans 1200003 1 3 1 0000000001200D80", "1200003 trans queued")
        Tranactions.GetTrans(LoadPanels(comms, site))
        Assert.Equal(owner.ID, Scalar("SELECT Person_ID FROM Alarm WHERE Panel_ID = @p0", panel))
        Dim package As Guid = Scalar("SELECT ID FROM ServerPackage WHERE MemoryLocation = @p0", card.ID.ToString())
        GetType(Comms).GetField("_in17ByteMode", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(comms, True)

        PackageProcessing.ProcessPackage(comms, LoadPanels(comms, site), "127.0.0.1", site)

        Assert.Equal(10, PackageStatus(package))
        standIn.Send("dump", "1200003 queued:")
        Assert.Contains("1200003 card " & "1200D80".PadLeft(34, "0"c), standIn.Log)
    End Sub

    ' A package ends done (10) when the panel took it, goes back to 1 when a card download could
    ' not be sent, and fails (20) otherwise, e.g. a door command older than a minute; each failure
    ' is logged (system transaction 7). A package left in progress (30) is picked up again, and an
    ' input status read (51) is done like any other read.
    <Theory>
    <InlineData("1200005", 1, Unlock5Minutes, "1776", 0, 1, 10)>
    <InlineData("1200005", 1, Unlock5Minutes, "1776", -5, 1, 20)>
    <InlineData("1200009", 49, "U", "credential", 0, 1, 1)>
    <InlineData("1200005", 5, "", "769", 0, 30, 10)>
    <InlineData("1200005", 51, "", "4624", 0, 1, 10)>
    Public Sub CommandQueue_SetsPackageStatus(serial As String, action As Integer, package As String, location As String, minutes As Integer, status As Integer, expected As Integer)
        Dim panel As Guid = AddPanel(serial)
        Dim id As Guid = Queue(panel, action, package, If(location = "credential", credential.ToString(), location), 8)
        Execute("UPDATE ServerPackage SET Status = @p1, DateCreated = DATEADD(MINUTE, @p2, GETUTCDATE()) WHERE ID = @p0", id, status, minutes)

        PackageProcessing.ProcessPackage(comms, LoadPanels(comms, site), "127.0.0.1", site)

        Assert.Equal(expected, PackageStatus(id))
        Assert.Equal(expected <> 10, CInt(Scalar("SELECT COUNT(*) FROM SystemTransaction WHERE Site_ID = @p0 AND Type = 7", site)) > 0)
    End Sub

    ' The daily sync queues the clock (action 9 at 32865) for the elevator panels of this server
    ' and drops package history older than a day; the panel then takes the clock from the command queue.
    <Fact>
    Public Sub ClockSync_QueuesClockForElevatorPanelsThatTakeIt()
        Dim elevator As Guid = AddPanel("1200006", Enums.PanelType.CA150EVKX)
        Dim access As Guid = AddPanel("1200007")
        Execute("INSERT INTO ECU (Panel_ID, SubType, Kiosk, Floor_Number) VALUES (@p0, 1, 1, 1)", elevator)
        Dim old As Guid = Guid.NewGuid(), recent As Guid = Guid.NewGuid()
        Execute("INSERT INTO ServerPackageHistory (ID, Site_ID, Panel_ID, RequestedAction, [Priority], Status, DateCreated) VALUES (@p0, @p2, @p3, 5, 5, 10, DATEADD(HOUR, -25, GETUTCDATE())) " &
                "INSERT INTO ServerPackageHistory (ID, Site_ID, Panel_ID, RequestedAction, [Priority], Status, DateCreated) VALUES (@p1, @p2, @p3, 5, 5, 10, DATEADD(HOUR, -23, GETUTCDATE()))", old, recent, site, access)

        Commands.MidNightSync(comms.ID)

        Assert.Equal({elevator.ToString(), "32865"}, Rows("SELECT Panel_ID, MemoryLocation FROM ServerPackage WHERE Site_ID = @p0 AND RequestedAction = 9", site).Select(Function(value) value.ToString()))
        Assert.Equal(New Object() {recent}, Rows("SELECT ID FROM ServerPackageHistory WHERE ID IN (@p0, @p1)", old, recent))
        Dim elevatorComms As New Comms(Enums.CommsType.VirtualElevator)
        Try
            PackageProcessing.ProcessPackage(elevatorComms, LoadPanels(elevatorComms, site), "127.0.0.1", site)
        Finally
            elevatorComms.StopTimers()
        End Try
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM ServerPackageHistory WHERE Panel_ID = @p0 AND RequestedAction = 9 AND Status = 10", elevator))
        Assert.Contains("1200006 sync clock", standIn.Log)
    End Sub

    ' Failed packages are deleted five minutes after they failed (at once without a time), the
    ' hourly auto-disable takes panels lost for a day out of polling, and the size check runs.
    <Fact>
    Public Sub Housekeeping_DeletesFailedPackagesAndDisablesLostPanels()
        Dim lostLong As Guid = AddPanel("1200008", status:=2), lostBriefly As Guid = AddPanel("1200008", status:=2)
        Execute("UPDATE DeviceStatus SET LastPolled = DATEADD(HOUR, -25, GETUTCDATE()) WHERE Device_ID = @p0 UPDATE DeviceStatus SET LastPolled = DATEADD(HOUR, -1, GETUTCDATE()) WHERE Device_ID = @p1", lostLong, lostBriefly)
        Dim failed As Guid() = {Queue(lostLong, 5, "", "769", 8), Queue(lostLong, 5, "", "769", 8), Queue(lostLong, 5, "", "769", 8)}
        Execute("UPDATE ServerPackage SET Status = 20, DateCompleted = DATEADD(MINUTE, -10, GETUTCDATE()) WHERE ID = @p0 UPDATE ServerPackage SET Status = 20, DateCompleted = GETUTCDATE() WHERE ID = @p1 UPDATE ServerPackage SET Status = 20 WHERE ID = @p2", failed(0), failed(1), failed(2))

        comms.DeleteFailedServerPackages()
        GetType(Comms).GetMethod("ExecuteAutoDisablePanels", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(comms, Nothing)

        Assert.Equal(New Object() {failed(1)}, Rows("SELECT ID FROM ServerPackage WHERE Panel_ID = @p0", lostLong))
        Assert.Equal(New Object() {1, 2}, {Scalar("SELECT Status FROM DeviceStatus WHERE Device_ID = @p0", lostLong), Scalar("SELECT Status FROM DeviceStatus WHERE Device_ID = @p0", lostBriefly)})
        Assert.True(DatabaseMaintenance.DatabaseSize() >= 0)
        Assert.Equal(CInt(Scalar("SELECT SERVERPROPERTY('EngineEdition')")) = 4, DatabaseMaintenance.IsSQLServerExpress())
    End Sub

    ' Every stored event becomes one CSV line of the used columns in position order, sent by
    ' UDP and appended to the output file named for this comms server.
    <Fact>
    Public Sub OutputModule_WritesOneLinePerStoredEvent()
        Dim outputFile As String = Path.GetTempFileName()
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            peer.Client.ReceiveTimeout = 10000
            Execute("UPDATE CommunicationServers SET OutputFilePath = @p1, UDPRemoteHost = '127.0.0.1', UDPRemotePort = @p2, UDPLocalHost = '127.0.0.1', UDPLocalPort = 0 WHERE ID = @p0 " &
                    "DELETE FROM OutputModuleColumn INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (1, 1, 1) INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (7, 1, 3) " &
                    "INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (9, 1, 2) INSERT INTO OutputModuleColumn (Type, Used, Position) VALUES (15, 0, 4)",
                    comms.ID, outputFile, CType(peer.Client.LocalEndPoint, IPEndPoint).Port)
            Dim outputComms As New Comms(Enums.CommsType.Regular)
            Try
                Dim panel As Guid = AddPanel("1200001")
                standIn.Send("alarm 1200001 3 40 2", "1200001 alarm queued")

                Tranactions.GetTrans(LoadPanels(outputComms, site))

                Dim line As String = $"{Scalar("SELECT TransType FROM Alarm WHERE Panel_ID = @p0", panel)},T1,Test panel"
                Assert.Equal({line}, File.ReadAllLines(outputFile))
                Assert.Equal(line, Text.Encoding.ASCII.GetString(peer.Receive(Nothing)))
            Finally
                outputComms.StopTimers()
                Execute("UPDATE CommunicationServers SET OutputFilePath = NULL, UDPRemoteHost = NULL, UDPRemotePort = NULL, UDPLocalHost = NULL, UDPLocalPort = NULL DELETE FROM OutputModuleColumn")
                File.Delete(outputFile)
            End Try
        End Using
    End Sub

    ' A memory write carries address, unescaped length and bank; every DLE in the data is doubled,
    ' and the frame ends with its length (DLE STX through DLE ETX) and the sum of all bytes before.
    <Theory>
    <InlineData(&H6F0, 0, "AB")>
    <InlineData(&H2011, 3, "A" & ChrW(16) & "B" & ChrW(16))>
    Public Sub CreateUploadPackage_FramesMemoryWrite(address As Integer, bank As Integer, data As String)
        Dim frame As String = data

        PackagesComm.CreateUploadPackage("1200001", frame, address, bank)

        Dim header As String = ChrW(16) & ChrW(2) & "1200001" & ChrW(&H16) & ChrW(address And &HFF) & ChrW(address >> 8) & ChrW(data.Length) & ChrW(0) & ChrW(bank)
        Assert.Equal(header & data.Replace(ChrW(16), ChrW(16) & ChrW(16)) & ChrW(16) & ChrW(3), frame.Substring(0, frame.Length - 4))
        Assert.Equal(frame.Length - 4, AscW(frame(frame.Length - 4)) + 256 * AscW(frame(frame.Length - 3)))
        Dim sum As Integer = frame.Take(frame.Length - 2).Sum(Function(c) AscW(c))
        Assert.Equal(sum Mod 65536, AscW(frame(frame.Length - 2)) + 256 * AscW(frame(frame.Length - 1)))
    End Sub

    ' Records: device type, transaction, device, card, BCD time hh mm ss DD MM YY (+ a binary
    ' millisecond byte in 34-byte records), credential bytes (16 spaces: none); 29-byte records
    ' carry a 17-byte card and a 3-byte site number instead. A time that is not BCD reads as 1990.
    <Theory>
    <InlineData(33, "01020100000000000004D2" & "063045151226" & "6F1C2A543B1D4E559A3E2F7A0C9D1B11", "1,2,1", "00000000000004D2", "2026-12-15 06:30:45.000", "6f1c2a54-3b1d-4e55-9a3e-2f7a0c9d1b11", 0)>
    <InlineData(34, "03280200000000000000FF" & "23595931122663" & "20202020202020202020202020202020", "3,40,2", "00000000000000FF", "2026-12-31 23:59:59.099", "00000000-0000-0000-0000-000000000000", 0)>
    <InlineData(29, "010201" & "00000000000000000000000000000004D2" & "000102" & "100000010126", "1,2,1", "00000000000000000000000000000004D2", "2026-01-01 10:00:00.000", "00000000-0000-0000-0000-000000000000", 258)>
    <InlineData(33, "01020100000000000004D2" & "0A3045151226" & "20202020202020202020202020202020", "1,2,1", "00000000000004D2", "1990-01-01 00:00:00.000", "00000000-0000-0000-0000-000000000000", 0)>
    Public Sub TransactionData_DecodesRecordLayouts(length As Integer, hex As String, fields As String, card As String, time As String, credentialID As String, siteNumber As Integer)
        Dim record As New String(Enumerable.Range(0, length).Select(Function(i) ChrW(Convert.ToInt32(hex.Substring(2 * i, 2), 16))).ToArray())

        Dim decoded As New TransactionData(record)

        Assert.Equal(fields, $"{decoded.DeviceType},{decoded.TransactionType},{decoded.DeviceNumber}")
        Assert.Equal(card, decoded.CardNumber)
        Assert.Equal(time, decoded.TimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        Assert.Equal(New Guid(credentialID), decoded.CredentialID)
        Assert.Equal(siteNumber, decoded.SettingSiteNumber)
    End Sub

    Private Shared ReadOnly Property CardHex As String
        Get
            Return "000004D2"
        End Get
    End Property

    Private Function AddPanel(serial As String, Optional type As Enums.PanelType = Enums.PanelType.CA4000, Optional port As Integer = 0, Optional status As Integer = 0) As Guid
        Dim panel As Guid = Guid.NewGuid()
        Execute("INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, Number, CommsType, CommsLocation, CommsIPAddress, CommsPort) VALUES (@p0, @p1, @p2, @p3, '1234', 'Test panel', 1, 1, @p4, '127.0.0.1', @p5) " &
                "INSERT INTO DeviceStatus (Device_ID, Status) VALUES (@p0, @p6)", panel, site, CInt(type), serial, comms.ID, If(port = 0, standIn.Port, port), status)
        Return panel
    End Function

    ' A reader upload gives each reader the groups of its own Present3, in its four time-zone bytes at 848.
    <Fact>
    Public Sub UploadReaders_GiveEachReaderItsOwnGroups()
        Dim panel As Guid = AddPanel("1000071")
        For number As Integer = 1 To 2
            Dim present3 As Guid = Guid.NewGuid()
            Execute("INSERT INTO Present3 (ID, Mode) VALUES (@p0, 1) INSERT INTO Reader (Panel_ID, Number, Present3_ID) VALUES (@p1, @p2, @p0)", present3, panel, number)
            For Each group In {number * 2 - 1, number * 2}
                Execute("INSERT INTO [Group] (ID, Number, Name) VALUES (@p1, @p2, 'Group') INSERT INTO Present3Groups (Present3_ID, Group_ID, Type) VALUES (@p0, @p1, 0)", present3, Guid.NewGuid(), group)
            Next
        Next

        Commands.SetUploadReaders(site, panel, Enums.PanelType.CA4000)

        Dim zones As String = Scalar("SELECT Package FROM ServerPackage WHERE Panel_ID = @p0 AND MemoryLocation = '848'", panel)
        Assert.Equal({1, 2, 0, 0, 3, 4, 0, 0}, zones.Take(8).Select(Function(c) AscW(c)))
    End Sub

    ''' <summary>
    ''' Door 1 of the panel with its entry reader 1.
    ''' </summary>
    Private Sub AddDoor(panel As Guid)
        Dim reader As Guid = Guid.NewGuid()
        Execute("INSERT INTO Door (ID, Panel_ID, Number, Name) VALUES (@p0, @p1, 1, 'Main door') INSERT INTO Reader (ID, Panel_ID, Number, Direction) VALUES (@p2, @p1, 1, 0) " &
                "INSERT INTO DoorReaders (Door_ID, Reader_ID) VALUES (@p0, @p2) INSERT INTO DeviceStatus (Device_ID, Status) VALUES (@p0, 0)", door, panel, reader)
    End Sub

    ''' <summary>
    ''' Queues a package as the web and the service do, through InsertServerPackage.
    ''' </summary>
    Private Function Queue(panel As Guid, action As Integer, package As String, location As String, amount As Object) As Guid
        Dim id As Guid = Guid.NewGuid()
        Execute("EXEC InsertServerPackage @ID = @p0, @Site_ID = @p1, @Panel_ID = @p2, @Package = @p3, @RequestedAction = @p4, @MemoryLocation = @p5, @MemoryBank = 0, @MemoryAmount = @p6",
                id, site, panel, package, action, location, If(amount, DBNull.Value))
        Return id
    End Function

    Private Shared Function PackageStatus(id As Guid) As Integer
        Return If(Scalar("SELECT Status FROM ServerPackage WHERE ID = @p0", id), Scalar("SELECT Status FROM ServerPackageHistory WHERE ID = @p0", id))
    End Function

    Private Shared Function WaitFor(value As Func(Of Object), milliseconds As Integer) As Object
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Dim result As Object = value()
        While (result Is Nothing OrElse IsDBNull(result)) AndAlso waited.ElapsedMilliseconds < milliseconds
            Thread.Sleep(250)
            result = value()
        End While
        Return result
    End Function

End Class
