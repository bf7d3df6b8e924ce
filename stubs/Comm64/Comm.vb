' Stand-in for the outside Comm64.Comm serial-port control (MSComm style), written from its callers in
' 002_JallaTra (Commands.OpenComPort, PackagesComm.ReceivePkg/Commprint) over System.IO.Ports. Only the
' members those callers use exist. CommPort n is the port "COMn" on Windows and "/dev/ttyS(n-1)" elsewhere,
' or the device the appSetting SerialPortName names, with {0} standing for n (e.g. "/tmp/ttyPanel{0}"
' for a pseudo-terminal from socat). Mono's SerialPort cannot open a pseudo-terminal (it sets DTR, which a
' pty refuses), so a device it refuses is used as a plain file, read by a background thread.

Imports System.Collections.Generic
Imports System.Configuration
Imports System.IO
Imports System.IO.Ports

Public Class Comm

    ' Settings the control cannot use raise error 380, "Invalid property value", as the control does.
    Private Const InvalidPropertyValue As Integer = 380

    Private ReadOnly port As New SerialPort()
    Private portNumber As Integer = 1
    Private portSettings As String = "9600,n,8,1"
    Private deviceIn As FileStream
    Private deviceOut As FileStream
    Private ReadOnly received As New List(Of Byte)

    ''' <summary>
    ''' When True, received NUL bytes are dropped.
    ''' </summary>
    Public Property NullDisgard As Boolean

    ''' <summary>
    ''' End-of-file character; kept for the callers, it does not change reading.
    ''' </summary>
    Public Property EOFChar As Integer

    Public Property CommPort As Integer
        Get
            Return portNumber
        End Get
        Set(value As Integer)
            If value < 1 Then Err.Raise(InvalidPropertyValue)
            portNumber = value
        End Set
    End Property

    ''' <summary>
    ''' "baud,parity,databits,stopbits", for example "57600,n,8,1".
    ''' </summary>
    Public Property Settings As String
        Get
            Return portSettings
        End Get
        Set(value As String)
            Dim parts As String() = If(value, "").Split(","c)
            If parts.Length <> 4 OrElse Not IsNumeric(parts(0)) OrElse Not IsNumeric(parts(2)) OrElse "neoms".IndexOf(parts(1).ToLowerInvariant()) < 0 OrElse (parts(3) <> "1" AndAlso parts(3) <> "1.5" AndAlso parts(3) <> "2") Then
                Err.Raise(InvalidPropertyValue)
            End If
            portSettings = value
        End Set
    End Property

    Public Property PortOpen As Boolean
        Get
            Return port.IsOpen OrElse deviceOut IsNot Nothing
        End Get
        Set(value As Boolean)
            If value = PortOpen Then Return
            If Not value Then
                port.Close()
                deviceIn?.Dispose()
                deviceOut?.Dispose()
                deviceOut = Nothing
                Return
            End If
            Dim parts As String() = portSettings.Split(","c)
            Dim nameFormat As String = ConfigurationManager.AppSettings("SerialPortName")
            port.PortName = If(Environment.OSVersion.Platform = PlatformID.Win32NT, "COM" & portNumber, If(nameFormat IsNot Nothing, String.Format(nameFormat, portNumber), "/dev/ttyS" & (portNumber - 1)))
            port.BaudRate = CInt(parts(0))
            port.Parity = CType("neoms".IndexOf(parts(1).ToLowerInvariant()), Parity)
            port.DataBits = CInt(parts(2))
            port.StopBits = If(parts(3) = "2", StopBits.Two, If(parts(3) = "1.5", StopBits.OnePointFive, StopBits.One))
            Try
                port.Open()
            Catch ex As IOException
                deviceOut = New FileStream(port.PortName, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
                deviceIn = New FileStream(port.PortName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
                Dim reader As New Threading.Thread(AddressOf ReadDevice) With {.IsBackground = True}
                reader.Start(deviceIn)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns the bytes waiting in the receive buffer (none when nothing arrived). The argument is the
    ''' control's count, where 0 means all that is waiting.
    ''' </summary>
    Public Function readBytes(count As Integer) As Byte()
        Dim data As Byte()
        If deviceOut IsNot Nothing Then
            SyncLock received
                data = received.GetRange(0, If(count > 0 AndAlso count < received.Count, count, received.Count)).ToArray()
                received.RemoveRange(0, data.Length)
            End SyncLock
        Else
            Dim waiting As Integer = port.BytesToRead
            If count > 0 AndAlso count < waiting Then waiting = count
            ReDim data(waiting - 1)
            Dim read As Integer = port.Read(data, 0, waiting)
            ReDim Preserve data(read - 1)
        End If
        If NullDisgard Then data = Array.FindAll(data, Function(b) b <> 0)
        Return data
    End Function

    Public Sub writeBytes(data As Byte())
        If deviceOut IsNot Nothing Then
            deviceOut.Write(data, 0, data.Length)
            deviceOut.Flush()
        Else
            port.Write(data, 0, data.Length)
        End If
    End Sub

    ''' <summary>
    ''' Gathers what arrives on a device opened as a file until it is closed.
    ''' </summary>
    Private Sub ReadDevice(device As Object)
        Dim buffer(255) As Byte
        Try
            Dim count As Integer = CType(device, FileStream).Read(buffer, 0, buffer.Length)
            While count > 0
                SyncLock received
                    received.AddRange(buffer.Take(count))
                End SyncLock
                count = CType(device, FileStream).Read(buffer, 0, buffer.Length)
            End While
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

End Class
