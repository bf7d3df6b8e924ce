Public Class ServiceTests

    ' The service logs its start for the comms type, keeps
    ' retrying while no database answers (App.config points at a closed port), and logs its stop.
    <Fact>
    Public Sub StartComms_LogsStartDatabaseRetryAndStop()
        Dim original As TextWriter = Console.Out
        Dim output As New StringWriter()
        Console.SetOut(TextWriter.Synchronized(output))
        Try
            Dim comms As New Thread(Sub() MainLoop.StartComms(175, Enums.CommsType.Regular)) With {.IsBackground = True}
            comms.Start()
            Dim waited As Integer = 0
            While Not output.ToString().Contains("Cannot connect to database") AndAlso waited < 60000
                Thread.Sleep(250)
                waited += 250
            End While
            MainLoop.StopComms()
            ' Without a Comms object the loop would retry in 60 s, on whatever database a later test points at.
            comms.Abort()
        Finally
            Console.SetOut(original)
        End Try

        Dim log As String = output.ToString()
        Dim started As Integer = log.IndexOf("Valvivio BrivoNo Started")
        Dim retry As Integer = log.IndexOf("Cannot connect to database")
        Dim stopped As Integer = log.IndexOf("Valvivio BrivoNo Stopped")
        Assert.True(started >= 0 AndAlso retry > started AndAlso stopped > retry, log)
    End Sub

    ' Every frame ends with a two-byte checksum, low byte first, that is the sum of all bytes
    ' before it (a doubled DLE counts twice). Only the unlock opcodes carry the password, padded
    ' with a CR to 7 characters; Commands.UnlockUnit relies on that.
    <Theory>
    <InlineData(&H90, "", False)>
    <InlineData(&H78, "", False)>
    <InlineData(&H73, "1234", True)>
    <InlineData(&H77, "12" & ChrW(16) & "4", True)>
    <InlineData(&H7A, "99", True)>
    Public Sub GsAssembleDataPackage_ChecksumsFrameAndCarriesUnlockPassword(opCode As Integer, password As String, carriesPassword As Boolean)
        Dim frame As String = PackagesComm.GsAssembleDataPackage(CType(opCode, Enums.OptCodes), "ABC1234", password)

        Assert.StartsWith(ChrW(16) & ChrW(2) & "ABC1234" & ChrW(opCode), frame)
        Dim sum As Integer = frame.Take(frame.Length - 2).Sum(Function(c) AscW(c))
        Assert.Equal(sum Mod 256, AscW(frame(frame.Length - 2)))
        Assert.Equal((sum \ 256) Mod 256, AscW(frame(frame.Length - 1)))
        Assert.Equal(carriesPassword, frame.Contains(password.Replace(ChrW(16), ChrW(16) & ChrW(16)) & vbCr))
    End Sub

    ' The actions the service queues itself are labelled by what they do when a package fails.
    <Theory>
    <InlineData(9, "32865", "Panel Clock Sync")>
    <InlineData(26, "929", "Reader Info")>
    <InlineData(6, "918", "Floor Status")>
    <InlineData(34, "1288", "Password")>
    <InlineData(49, "0", "Credential")>
    <InlineData(62, "0", "Disaster Recovery")>
    Public Sub GetPackageType_LabelsQueuedActions(action As Long, memoryLocation As String, label As String)
        Dim getPackageType As MethodInfo = GetType(PackageProcessing).GetMethod("GetPackageType", BindingFlags.NonPublic Or BindingFlags.Static)

        Assert.Equal(label, getPackageType.Invoke(Nothing, {action, memoryLocation}))
    End Sub

    ' A panel's model and version bytes are read as two lower-case hex digits each.
    <Fact>
    Public Sub Calcden2hex_GivesTwoDigitsPerByte()
        Assert.Equal({"05", "0a", "ab", "ff"}, {"5", "10", "171", "255"}.Select(Function(value) Utils.calcden2hex(value)))
    End Sub

End Class
