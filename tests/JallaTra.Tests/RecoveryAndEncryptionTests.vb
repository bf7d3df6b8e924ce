' Disaster recovery, SDAC and reverse encryption and serial comms against the SQL Server
' stand-in (SQLSERVER_PORT, default 14330, schema loaded) and the panel stand-in, which each test starts.
Public Class RecoveryAndEncryptionTests
    Implements IDisposable

    Private Const Key As String = "00112233445566778899AABBCCDDEEFF"
    Private ReadOnly started As New List(Of Process)
    Private ReadOnly panelLog As New Text.StringBuilder()
    Private ReadOnly originalConnection As String
    Private ReadOnly comms As Comms
    Private ReadOnly site As Guid = Guid.NewGuid()

    Public Sub New()
        Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Valvivio")
        originalConnection = settings.ConnectionString
        SetConnectionString(StandInConnection)
        ' As a Process thread starts.
        SharedValues.Encryption = False
        SharedValues.Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        comms = New Comms(Enums.CommsType.Regular)
        Execute("UPDATE CommunicationServers SET EncryptionKey = @p1 WHERE ID = @p0", comms.ID, Key)
        Execute("INSERT INTO Site (ID, Name) VALUES (@p0, 'Test site')", site)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each standIn In started
            If Not standIn.HasExited Then standIn.Kill()
        Next
        Execute("UPDATE Panel SET Deleted = 1 WHERE Site_ID = @p0", site)
        Execute("UPDATE CommunicationServers SET EncryptionKey = NULL WHERE ID = @p0", comms.ID)
        comms.StopTimers()
        SetField(GetType(MainLoop), "CommsObj", Nothing)
        CType(GetType(MainLoop).GetField("ReverseListener", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), TcpListener)?.Stop()
        SetField(GetType(MainLoop), "ReverseListener", Nothing)
        SharedValues.Encryption = False
        SetConnectionString(originalConnection)
    End Sub

    ' Action 62 reads a CA200's configuration back from the stand-in's memory (dr-example.json).
    <Fact>
    Public Sub DisasterRecovery_RebuildsPanelRowsFromPanelMemory()
        Dim port As Integer = StartPanel("--config", Path.Combine(Root, "stubs/panel/dr-example.json"))
        Dim panel As Guid = AddPanel(Enums.PanelType.CA200, "2000001", 1, port, 3)
        Dim antiPassback As Guid = Guid.NewGuid()
        Execute("INSERT INTO AntiPassback (ID) VALUES (@p1) INSERT INTO ACU (Panel_ID, AntiPassback_ID) VALUES (@p0, @p1)", panel, antiPassback)
        For number As Integer = 1 To 8
            Execute("INSERT INTO Input (Panel_ID, Number, Name) VALUES (@p0, @p1, 'Input')", panel, number)
            If number <= 4 Then Execute("INSERT INTO AuxiliaryOutput (Panel_ID, Number, Name) VALUES (@p0, @p1, 'Output')", panel, number)
            If number <= 2 Then Execute("INSERT INTO Present3 (ID) VALUES (@p2) INSERT INTO Reader (ID, Panel_ID, Number, Present3_ID) VALUES (@p3, @p0, @p1, @p2) INSERT INTO Door (ID, Panel_ID, Number, Name) VALUES (@p4, @p0, @p1, 'Door') INSERT INTO DoorReaders (Door_ID, Reader_ID) VALUES (@p4, @p3)",
                                        panel, number, Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid())
        Next
        For number As Integer = 1 To 2
            Execute("INSERT INTO [Group] (ID, Number, Name) VALUES (@p1, @p2, 'Group') INSERT INTO SiteGroups (Site_ID, Group_ID) VALUES (@p0, @p1)", site, Guid.NewGuid(), number)
        Next
        Dim zone As Guid = Guid.NewGuid()
        Execute("INSERT INTO [TimeZone] (ID, Name) VALUES (@p1, 'Office hours') INSERT INTO SiteTimeZones (Site_ID, TimeZone_ID, TimeZoneNumber) VALUES (@p0, @p1, 1) UPDATE Site SET DefaultTimeZone_ID = @p1 WHERE ID = @p0", site, zone)
        Execute("INSERT INTO ServerPackage (Site_ID, Panel_ID, RequestedAction, MemoryAmount) VALUES (@p0, @p1, 62, 6)", site, panel)

        PackageProcessing.ProcessPackage(comms, LoadPanels(comms, site), "127.0.0.1", site)

        Assert.Equal("Warehouse", Scalar("SELECT Name FROM Panel WHERE ID = @p0", panel))
        Assert.Equal("Loading dock|5|300|Side entrance|10|30", String.Join("|", Rows("SELECT Name, RelayUnlockTime, DoorHeldOpenTime FROM Door WHERE Panel_ID = @p0 ORDER BY Number", panel)))
        Assert.Equal("Dock contact|Side contact|Fire panel", String.Join("|", Rows("SELECT TOP 3 Name FROM Input WHERE Panel_ID = @p0 ORDER BY Number", panel)))
        Assert.Equal("Siren|Strobe|Dock light|Buzzer", String.Join("|", Rows("SELECT Name FROM AuxiliaryOutput WHERE Panel_ID = @p0 ORDER BY Number", panel)))
        Assert.Equal("3|15", String.Join("|", Rows("SELECT AntiPassbackMode, AntiPassbackTimedMinutes FROM AntiPassback WHERE ID = @p0", antiPassback)))
        Assert.Equal(CDate("1900-01-01 17:00"), Scalar("SELECT FridayStop FROM Schedule WHERE TimeZone_ID = @p0", zone))
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM SiteHolidays WHERE Site_ID = @p0", site))
        ' The dated holiday's year byte 0x27 is hex-coded, as its day and month are: 2027.
        Assert.Equal(New Date(2027, 1, 1), Scalar("SELECT HolidayDate FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID WHERE Site_ID = @p0 AND RecurrenceMode = 0", site))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM Credential WHERE HexNumber = '00000000000A1B2C' AND Deleted = 0"))
        ' Reader jumpers 000000 (byte 0x3F at 962, bits inverted) give the short number format.
        Assert.Equal(".010-06956", Scalar("SELECT Number FROM Credential WHERE HexNumber = '00000000000A1B2C' AND Deleted = 0"))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM SystemTransaction WHERE Site_ID = @p0 AND DescriptionFormat = 'Disaster Recovery Process Finished'", site))
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM SystemTransaction WHERE Site_ID = @p0 AND Type = 11", site))
    End Sub

    ' An SDAC panel sends the vector and then talks encrypted; the stand-in decrypts, answers, and
    ' the service decrypts the status reply.
    <Fact>
    Public Sub SdacPanel_PolledEncrypted()
        Dim port As Integer = StartPanel("--panel", "1800001", "--encrypted", "--key", Key)
        Dim panel As Guid = AddPanel(Enums.PanelType.SDAC, "1800001", 1, port, 0)
        Dim panels As List(Of Panel) = LoadPanels(comms, site)

        Tranactions.GetTrans(panels)

        Assert.True(panels.Single().GotStatusResponse, panelLog.ToString())
        Assert.Contains("1800001 status 0x78 -> alarms F transactions F", panelLog.ToString())
        ' Sending leaves the decrypt vector as the handshake drew it (the stand-in cipher keeps its own state).
        Assert.Equal(SharedValues.ThreadEncryptVector, SharedValues.ThreadDecryptVector)
        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastPolled FROM DeviceStatus WHERE Device_ID = @p0", panel))
    End Sub

    ' In Reverse mode the service listens on ListenPort, takes the stand-in's call, sends the vector
    ' and polls the panel encrypted on that connection.
    <Fact>
    Public Sub ReverseMode_AcceptsThePanelsConnection()
        Dim listenPort As Integer = FreePort()
        Execute("UPDATE CommunicationServers SET ListenPort = @p1 WHERE ID = @p0", comms.ID, listenPort)
        Dim panel As Guid = AddPanel(Enums.PanelType.CA4000, "1000009", 2, 0, 0)
        StartPanel("--panel", "1000009", "--encrypted", "--key", Key, "--connect", $"127.0.0.1:{listenPort}")

        RunService(Enums.CommsType.Reverse, Function() Not IsDBNull(Scalar("SELECT LastPolled FROM DeviceStatus WHERE Device_ID = @p0", panel)))

        Assert.Contains("1000009 status 0x90 -> alarms F transactions F", panelLog.ToString())
    End Sub

    ' A serial panel (CommsType 0, port 7) is polled through a pseudo-terminal that socat joins to
    ' the stand-in; App.config names port n /tmp/jallatra-tests-tty{n}.
    <Fact>
    Public Sub SerialPanel_PolledThroughPseudoTerminal()
        Dim port As Integer = StartPanel("--panel", "1000007")
        Start("socat", $"pty,raw,echo=0,link=/tmp/jallatra-tests-tty7 tcp:127.0.0.1:{port}")
        Dim panel As Guid = AddPanel(Enums.PanelType.CA4000, "1000007", 0, 7, 0)
        SetField(GetType(MainLoop), "AlreadyDoingSerial", False)

        Try
            RunService(Enums.CommsType.Regular, Function() Not IsDBNull(Scalar("SELECT LastPolled FROM DeviceStatus WHERE Device_ID = @p0", panel)))
        Finally
            SharedValues.valvivioSerialPort.PortOpen = False
        End Try
        Assert.Contains("1000007 status 0x90 -> alarms F transactions F", panelLog.ToString())
    End Sub

    ' The cipher behind the Declares works in place on any length, keeps its state between calls, and
    ' keeps encrypting and decrypting apart, so two ends seeded with one vector understand each other.
    <Theory>
    <InlineData(Key, 1)>
    <InlineData(Key & Key, 7)>
    Public Sub Cipher_RoundTripsInChunksThroughTheDeclares(keyText As String, chunk As Integer)
        Dim initVector As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim service As Integer, panel As Integer
        Assert.Equal(1, SharedValues.VB_Init(3, initVector(0), keyText, keyText.Length * 4, 2, service))
        Assert.Equal(1, SharedValues.VB_Init(3, initVector(0), keyText, keyText.Length * 4, 2, panel))
        Dim plain As Byte() = StatusFrame("1000001").Concat(Text.Encoding.ASCII.GetBytes("odd length")).ToArray()
        Dim data As Byte() = CType(plain.Clone(), Byte())

        For offset As Integer = 0 To data.Length - 1 Step chunk
            Dim count As Integer = Math.Min(chunk, data.Length - offset)
            SharedValues.VB_Encrypt(service, initVector(0), data(offset), data(offset), count)
        Next
        Assert.NotEqual(plain, data)
        SharedValues.VB_Decrypt(panel, initVector(0), data(0), data(0), data.Length)

        Assert.Equal(plain, data)
    End Sub

    ' The vector comes from one random draw for both directions; without a key there is no handle
    ' ("to stop encryption in case key administration breaks").
    <Theory>
    <InlineData(Key, 1)>
    <InlineData(Nothing, 0)>
    Public Sub InitEncryption_SeedsBothVectorsOrStopsWithoutKey(keyText As String, expected As Integer)
        Execute("UPDATE CommunicationServers SET EncryptionKey = @p1 WHERE ID = @p0", comms.ID, If(keyText, CObj(DBNull.Value)))
        SharedValues.encHandle = 0

        Assert.Equal(expected, Encryption.InitEncryption(SharedValues.ThreadEncryptVector, comms.ID))
        Assert.Equal(SharedValues.ThreadEncryptVector, SharedValues.ThreadDecryptVector)
        Assert.Equal(expected = 1, SharedValues.encHandle <> 0)
        Assert.Equal(expected = 1, SharedValues.ThreadEncryptVector.Any(Function(b) b <> 0))
    End Sub

    ' Reverse handshake: a panel that dials in first gets the 16-byte vector in clear, then requests
    ' encrypted under it; a call from an address with no reverse panel is hung up on. The caller
    ' dials from 127.0.5.1, an address of its own.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ReverseHandshake_SendsVectorInClearThenEncryptedFrames(panelAtAddress As Boolean)
        Dim listenPort As Integer = FreePort()
        Execute("UPDATE CommunicationServers SET ListenPort = @p1 WHERE ID = @p0", comms.ID, listenPort)
        If panelAtAddress Then AddPanel(Enums.PanelType.CA4000, "1000010", 2, 0, 0, "127.0.5.1")
        Dim received As New List(Of Byte)
        Dim caller As New Thread(Sub()
                                     Using client As New TcpClient(New IPEndPoint(IPAddress.Parse("127.0.5.1"), 0))
                                         Thread.Sleep(1000)
                                         client.Connect("127.0.0.1", listenPort)
                                         client.ReceiveTimeout = 8000
                                         Dim buffer(255) As Byte
                                         Try
                                             Dim count As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                                             While count > 0 AndAlso received.Count < 28
                                                 received.AddRange(buffer.Take(count))
                                                 count = client.GetStream().Read(buffer, 0, buffer.Length)
                                             End While
                                         Catch ex As IOException
                                         End Try
                                     End Using
                                 End Sub)
        caller.Start()

        RunService(Enums.CommsType.Reverse, Function() Not caller.IsAlive)

        If Not panelAtAddress Then
            Assert.Empty(received)
            Return
        End If
        Dim initVector As Byte() = received.Take(16).ToArray()
        Dim frame As Byte() = received.Skip(16).Take(12).ToArray()
        Dim handle As Integer
        SharedValues.VB_Init(3, initVector(0), Key, Key.Length * 4, 2, handle)
        SharedValues.VB_Decrypt(handle, initVector(0), frame(0), frame(0), frame.Length)
        Assert.Equal(StatusFrame("1000010"), frame)
    End Sub

    ''' <summary>
    ''' The start of a status request: DLE STX, serial number, CHECK_STATUS, DLE ETX.
    ''' </summary>
    Private Shared Function StatusFrame(serial As String) As Byte()
        Return New Byte() {16, 2}.Concat(Text.Encoding.ASCII.GetBytes(serial)).Concat({CByte(&H90), CByte(16), CByte(3)}).ToArray()
    End Function

    ''' <summary>
    ''' Runs the service's main loop until done returns True (at most 40 seconds), then stops it.
    ''' </summary>
    Friend Shared Sub RunService(commsType As Enums.CommsType, done As Func(Of Boolean))
        Dim loopThread As New Thread(Sub() MainLoop.StartComms(175, commsType)) With {.IsBackground = True}
        loopThread.Start()
        Dim waited As New Stopwatch()
        waited.Start()
        While Not done() AndAlso waited.ElapsedMilliseconds < 40000
            Thread.Sleep(250)
        End While
        MainLoop.StopComms()
        loopThread.Join(15000)
    End Sub

    Private Function AddPanel(type As Enums.PanelType, serial As String, commsType As Integer, port As Integer, status As Integer, Optional ip As String = "127.0.0.1") As Guid
        Dim panel As Guid = Guid.NewGuid()
        Execute("INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, CommsType, CommsLocation, CommsIPAddress, CommsPort, CommsBaudRate) VALUES (@p0, @p1, @p2, @p3, '1234', 'Test panel', @p4, @p5, @p8, @p6, 0) INSERT INTO DeviceStatus (Device_ID, Status) VALUES (@p0, @p7)",
                panel, site, CInt(type), serial, commsType, comms.ID, port, status, ip)
        Return panel
    End Function

    Private Function StartPanel(ParamArray arguments As String()) As Integer
        Dim port As Integer = FreePort()
        ' The stand-in names its panels first, before it listens or connects.
        StartStandIn(started, panelLog, "panels ", String.Join(" ", {PanelStandInDll, "--port", port.ToString()}.Concat(arguments)))
        Thread.Sleep(300)
        Return port
    End Function

    Private Function Start(fileName As String, arguments As String) As Process
        Dim standIn As Process = Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True})
        started.Add(standIn)
        Thread.Sleep(200)
        Return standIn
    End Function

End Class
