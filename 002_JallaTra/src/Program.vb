Imports System.Configuration
Imports System.Threading

''' <summary>
''' Console host of the comms service: JallaTra.exe [CommsType [SendRecWaitTimer]]. CommsType is
''' Regular, Reverse or VirtualElevator (or 0, 1, 10) and SendRecWaitTimer is in milliseconds;
''' missing arguments come from the appSettings of the same names. Ctrl+C or SIGTERM stops it.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim commsType As Enums.CommsType = CType([Enum].Parse(GetType(Enums.CommsType), If(args.Length > 0, args(0), ConfigurationManager.AppSettings("CommsType")), True), Enums.CommsType)
        Dim sendRecWaitTimer As Integer = CInt(If(args.Length > 1, args(1), ConfigurationManager.AppSettings("SendRecWaitTimer")))

        ' StartComms only returns once the loop stops, and keeps retrying while no database
        ' answers, so it runs beside the wait for the stop signal.
        Dim commsThread As New Thread(Sub() MainLoop.StartComms(sendRecWaitTimer, commsType)) With {.IsBackground = True}
        commsThread.Start()

        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            WaitForUnixStop()
        Else
            Dim stopRequested As New ManualResetEvent(False)
            AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                   e.Cancel = True
                                                   stopRequested.Set()
                                               End Sub
            stopRequested.WaitOne()
        End If

        MainLoop.StopComms()
        ' The loop leaves after its current pass; panel threads still inside a pass end with the
        ' process.
        commsThread.Join(5000)
        Environment.Exit(0)
        Return 0
    End Function

    ''' <summary>
    ''' Waits for SIGINT (Ctrl+C) or SIGTERM. Kept apart so that Mono.Posix is only loaded under
    ''' Mono.
    ''' </summary>
    Private Sub WaitForUnixStop()
        Mono.Unix.UnixSignal.WaitAny({New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT), New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGTERM)})
    End Sub

End Module
