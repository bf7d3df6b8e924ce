Imports System.Security.Cryptography


Friend Partial Class DisasterRecovery
End Class
