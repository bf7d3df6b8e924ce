''' <summary>
''' Holds shared state for the program's serial, network and encryption code. Fields marked
''' ThreadStatic exist separately on each thread, and their initializers run only once, in the type
''' initializer. So on any other thread TryInactivePanelsCOM starts at DateTime.MinValue and Pstate,
''' Pstatd and RecPkg start as Nothing. Unmarked fields such as the serial port object,
''' EncryptionKey and SendRecWaitTimer are shared by all threads. VB_Init from cbx_enc_2_0 hands out
''' a handle through ptrHandle, VB_Encrypt, VB_Decrypt and VB_Cleanup take it by value, and
''' encHandle gives each thread its own slot for it.
''' </summary>
Public Class SharedValues
  Public Shared SerialCheckInactive As Boolean
  <ThreadStatic()> Public Shared Encryption As Boolean
  Public Shared isKONEIntegration As Boolean
  Public Shared isTKEIntegration As Boolean
  Public Shared valvivioSerialPort As New Comm64.Comm
  <ThreadStatic()> Public Shared Socket As Net.Sockets.Socket
  <ThreadStatic()> Public Shared reverseNetworking As Boolean
  <ThreadStatic()> Public Shared usingnic As Boolean
  <ThreadStatic()> Public Shared RecPkg() As Byte

  Public Shared SendRecWaitTimer As Integer = 175
  Public Shared Debug As Boolean = False

  <ThreadStatic()> Public Shared TryInactivePanelsCOM As DateTime = DateTime.UtcNow

  <ThreadStatic()> Public Shared Pstate(255) As Short
  <ThreadStatic()> Public Shared Pstatd(255) As Short

  <ThreadStatic()> Public Shared NICCheckInactive As Boolean

  Declare Function VB_Init Lib "cbx_enc_2_0" Alias "_VB_Init@24" (ByVal mode As Integer, ByRef initVector As Byte, ByVal Key As String, ByVal keyLength As Integer, ByVal encryptionType As Integer, ByRef ptrHandle As Integer) As Integer
  Declare Function VB_Encrypt Lib "cbx_enc_2_0" Alias "_VB_Encrypt@20" (ByVal handle As Integer, ByRef initVector As Byte, ByRef plainText As Byte, ByRef cipherText As Byte, ByRef textLen As Integer) As Integer
  Declare Function VB_Decrypt Lib "cbx_enc_2_0" Alias "_VB_Decrypt@20" (ByVal handle As Integer, ByRef initVector As Byte, ByRef cipherText As Byte, ByRef plainText As Byte, ByRef textLen As Integer) As Integer
  Declare Function VB_Cleanup Lib "cbx_enc_2_0" Alias "_VB_Cleanup@4" (ByVal handle As Integer) As Integer

  Public Shared EncryptionKey As String
  <ThreadStatic()> Public Shared encHandle As Integer
  <ThreadStatic()> Public Shared ThreadEncryptVector() As Byte
  <ThreadStatic()> Public Shared ThreadDecryptVector() As Byte


End Class
