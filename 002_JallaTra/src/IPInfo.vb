' Holds one remote endpoint's address, port and socket, its own cipher handle and vectors, and its
' site and master identifiers.
Imports System.Net.Sockets

Public Class IPInfo
    Public Property IP As String
    Public Property Port As Integer
    Public Property IPencHandle As Integer
    Public Property DecryptVector As Byte()
    Public Property EncryptVector As Byte()
    Public Property Socket As Socket
    Public Property Site_ID As Guid
    Public Property MasterSerial As String
    Public Property Master_ID As Guid
End Class
