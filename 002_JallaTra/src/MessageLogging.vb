''' <summary>
''' SystemTransaction types written while a disaster recovery step runs: 12 before each step, 20
''' when it succeeds and 11 when it fails.
''' </summary>
Friend Class MessageLogging
    Friend Enum LogMsg As Integer
        DisasterRecoveryFailed = 11
        DisasterRecoveryStarted = 12
        DisasterRecoveryCompleted = 20
    End Enum
End Class
