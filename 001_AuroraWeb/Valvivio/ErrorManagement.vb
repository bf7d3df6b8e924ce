Imports System.Security

Public Module ErrorManagement
    ''' <summary>
    ''' Event log the entries go to; the host sets it at start-up.
    ''' </summary>
    Public Property WindowsEventLogName As String = "Valvivio"

    ''' <summary>
    ''' Logs the error to the Console and the Event Viewer.
    ''' </summary>
    ''' <param name="errorMessage">Message to be logged.</param>
    Public Sub LogError(errorMessage As String)
        ' Written first, so the console copy appears even when the event log cannot be used.
        System.Console.Error.WriteLine(errorMessage)

        Dim myLog As New EventLog

        Try
            If Not EventLog.SourceExists(WindowsEventLogName) Then
                EventLog.CreateEventSource(WindowsEventLogName, WindowsEventLogName)
            End If

            myLog.Source = WindowsEventLogName
            myLog.WriteEntry(errorMessage, EventLogEntryType.Error)
        Catch ex As SecurityException
            ' Creating an event source needs administrative rights; the console copy remains.
        Catch ex As InvalidOperationException
            ' No event log on this host; the console copy remains.
        Finally
            myLog.Dispose()
        End Try
    End Sub
End Module
