Option Explicit On
Option Infer On

Imports System.Diagnostics
Imports System.Security

Public Module ErrorManagement
    Private LogName As String = "ValvivioBrivoNo"

    ''' <summary>
    '''   Logs the error to the Console and the Event Viewer.
    ''' </summary>
    ''' <param name="errorMessage">Message to be logged.</param>
    Public Sub LogError(errorMessage As String)
        ' Written before the Try, so the console copy appears even when the event log cannot
        ' be used.
        System.Console.WriteLine(errorMessage)

        Dim myLog As New EventLog

        ' Only SecurityException is swallowed, and creating an event source needs
        ' administrative rights. Any other exception reaches the caller, and Finally still
        ' disposes the log.
        Try
            ' "." is the local computer.
            If Not EventLog.Exists(LogName, ".") Then
                EventLog.CreateEventSource("Valvivio BrivoNo", "ValvivioBrivoNo")
            End If

            myLog.Source = LogName

            ' The entry is the application title, a blank line, then the message.
            myLog.WriteEntry(String.Format("{0}{1}{1}{2}", My.Application.Info.Title.ToString(), System.Environment.NewLine, errorMessage), EventLogEntryType.Error)
        Catch ex As SecurityException
            ' If an exception occurred, don't do anything. Handle this case silently.
        Finally
            myLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    '''   Logs the warning to the Console and the Event Viewer.
    ''' </summary>
    ''' <param name="warningMessage">Message to be logged.</param>
    Public Sub LogWarning(warningMessage As String)
        ' Identical to LogError except for the entry type. Keep the three subs in step.
        System.Console.WriteLine(warningMessage)

        Dim myLog As New EventLog

        Try
            If Not EventLog.Exists(LogName, ".") Then
                EventLog.CreateEventSource("Valvivio BrivoNo", "ValvivioBrivoNo")
            End If

            myLog.Source = LogName

            myLog.WriteEntry(String.Format("{0}{1}{1}{2}", My.Application.Info.Title.ToString(), System.Environment.NewLine, warningMessage), EventLogEntryType.Warning)
        Catch ex As SecurityException
            ' If an exception occurred, don't do anything. Handle this case silently.
        Finally
            myLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Logs the information to the Console and the Event Viewer.
    ''' </summary>
    ''' <param name="infoMessage">Message to be logged.</param>
    Public Sub LogInfo(infoMessage As String)
        System.Console.WriteLine(infoMessage)

        Dim myLog As New EventLog

        Try
            If Not EventLog.Exists(LogName, ".") Then
                EventLog.CreateEventSource("Valvivio BrivoNo", "ValvivioBrivoNo")
            End If

            myLog.Source = LogName

            myLog.WriteEntry(String.Format("{0}{1}{1}{2}", My.Application.Info.Title.ToString(), System.Environment.NewLine, infoMessage), EventLogEntryType.Information)
        Catch ex As SecurityException
            ' If an exception occurred, don't do anything. Handle this case silently.
        Finally
            myLog.Dispose()
        End Try
    End Sub

End Module
