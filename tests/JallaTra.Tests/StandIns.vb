Imports System.Text

''' <summary>
''' What the tests that run the service against the stand-ins share: the SQL Server stand-in
''' (SQLSERVER_PORT, default 14330, schema loaded) reached through the service's own DAL, and the
''' panels a Process thread would load.
''' </summary>
Friend Module StandIns

    Friend ReadOnly Root As String = FindRoot()

    Friend ReadOnly PanelStandInDll As String = Path.Combine(Root, "stubs/panel/bin/Debug/net10.0/PanelStandIn.dll")

    Friend ReadOnly StandInConnection As String = $"Data Source=127.0.0.1,{If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")};Initial Catalog=Aurora;Integrated Security=False;User ID=sa;Password=AccessControl1"

    Friend Sub Execute(sql As String, ParamArray values As Object())
        Using connection = DAL.Common.GetNewConnection(), command = DAL.Common.GetNewCommand(sql, connection)
            AddValues(command, values)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Scalar(sql As String, ParamArray values As Object()) As Object
        Return Rows(sql, values).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Every value of every row, in order.
    ''' </summary>
    Friend Function Rows(sql As String, ParamArray values As Object()) As List(Of Object)
        Dim result As New List(Of Object)
        Using connection = DAL.Common.GetNewConnection(), command = DAL.Common.GetNewCommand(sql, connection)
            AddValues(command, values)
            connection.Open()
            Using reader = command.ExecuteReader()
                While reader.Read()
                    For i As Integer = 0 To reader.FieldCount - 1
                        result.Add(reader(i))
                    Next
                End While
            End Using
        End Using
        Return result
    End Function

    Private Sub AddValues(command As Common.DbCommand, values As Object())
        For i As Integer = 0 To values.Length - 1
            Dim parameter = command.CreateParameter()
            parameter.ParameterName = "@p" & i
            parameter.Value = values(i)
            command.Parameters.Add(parameter)
        Next
    End Sub

    ''' <summary>
    ''' Points the service's "Valvivio" connection string elsewhere for the rest of the run.
    ''' </summary>
    Friend Sub SetConnectionString(connectionString As String)
        Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Valvivio")
        Dim readOnlyField As FieldInfo = GetType(ConfigurationElement).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).First(Function(f) f.FieldType Is GetType(Boolean) AndAlso f.Name.ToLowerInvariant().Contains("readonly"))
        readOnlyField.SetValue(settings, False)
        settings.ConnectionString = connectionString
    End Sub

    Friend Sub SetField(owner As Type, name As String, value As Object)
        owner.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    ''' <summary>
    ''' The panels of one site among those a Process thread loads for 127.0.0.1 (MainLoop.LoadACUList).
    ''' </summary>
    Friend Function LoadPanels(comms As Comms, site As Guid) As List(Of Panel)
        Dim panels As New List(Of Panel)
        GetType(MainLoop).GetMethod("LoadACUList", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {comms, panels, "127.0.0.1"})
        Return panels.Where(Function(p) p.Site_ID = site).ToList()
    End Function

    Friend Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Starts a stand-in (a dotnet program) into started, keeping what it prints in log, once it has printed ready.
    ''' </summary>
    Friend Function StartStandIn(started As List(Of Process), log As StringBuilder, ready As String, arguments As String) As Process
        Dim standIn As Process = Process.Start(New ProcessStartInfo("dotnet", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True})
        started.Add(standIn)
        ' A thread of its own reads what it prints (an asynchronous read would hold a pool thread).
        Dim reader As New Thread(Sub()
                                     Dim line As String = standIn.StandardOutput.ReadLine()
                                     While line IsNot Nothing
                                         SyncLock log
                                             log.AppendLine(line)
                                         End SyncLock
                                         line = standIn.StandardOutput.ReadLine()
                                     End While
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        SpinWait.SpinUntil(Function() Printed(log).Contains(ready), 20000)
        Assert.Contains(ready, Printed(log))
        Return standIn
    End Function

    Friend Function Printed(log As StringBuilder) As String
        SyncLock log
            Return log.ToString()
        End SyncLock
    End Function

    Private Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "AccessControl.sln"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

End Module

''' <summary>
''' The panel stand-in (stubs/panel) as a process on a free port for one test class, playing the
''' panels of a config file; events are given and memory dumped through its standard input.
''' </summary>
Public Class PanelStandInProcess
    Implements IDisposable

    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly configFile As String = Path.GetTempFileName()
    Private ReadOnly output As New StringBuilder()
    Private ReadOnly standIn As Process

    ''' <summary>
    ''' 1200001 to 1200008 take password 1234; 1200009 wants 4321.
    ''' </summary>
    Public Sub New()
        Dim panels = Enumerable.Range(1, 9).Select(Function(n) $"{{""serial"": ""120000{n}"", ""password"": ""{If(n = 9, "4321", "1234")}"", ""firmware"": ""9.47""}}")
        File.WriteAllText(configFile, $"{{""panels"": [{String.Join(",", panels)}]}}")
        standIn = StartStandIn(New List(Of Process), output, "listening on", $"{PanelStandInDll} --port {Port} --config {configFile}")
    End Sub

    Public ReadOnly Property Log As String
        Get
            Return Printed(output)
        End Get
    End Property

    ''' <summary>
    ''' Sends one command line and waits for the line it answers with.
    ''' </summary>
    Public Sub Send(command As String, answer As String)
        Dim before As Integer = Log.Length
        standIn.StandardInput.WriteLine(command)
        WaitFor(answer, before)
    End Sub

    Private Sub WaitFor(text As String, after As Integer)
        Dim waited As Stopwatch = Stopwatch.StartNew()
        While Log.IndexOf(text, after, StringComparison.Ordinal) < 0
            If waited.ElapsedMilliseconds > 20000 Then Throw New TimeoutException($"the panel stand-in did not say ""{text}"":{Environment.NewLine}{Log}")
            Thread.Sleep(50)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not standIn.HasExited Then standIn.Kill()
        File.Delete(configFile)
    End Sub

End Class
