' Stand-in for the outside Comm64.Comm serial-port control (MSComm style), written from its callers in
' 002_JallaTra (Commands.OpenComPort, PackagesComm.ReceivePkg/Commprint) over System.IO.Ports. Only the
' members those callers use exist. CommPort n is the port "COMn" on Windows and "/dev/ttyS(n-1)" elsewhere.

Imports System.IO.Ports

Public Class Comm

    ' Settings the control cannot use raise error 380, "Invalid property value", as the control does.
    Private Const InvalidPropertyValue As Integer = 380

    Private ReadOnly port As New SerialPort()
    Private portNumber As Integer = 1
    Private portSettings As String = "9600,n,8,1"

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
            Return port.IsOpen
        End Get
        Set(value As Boolean)
            If value = port.IsOpen Then Return
            If Not value Then
                port.Close()
                Return
            End If
            Dim parts As String() = portSettings.Split(","c)
            port.PortName = If(Environment.OSVersion.Platform = PlatformID.Win32NT, "COM" & portNumber, "/dev/ttyS" & (portNumber - 1))
            port.BaudRate = CInt(parts(0))
            port.Parity = CType("neoms".IndexOf(parts(1).ToLowerInvariant()), Parity)
            port.DataBits = CInt(parts(2))
            port.StopBits = If(parts(3) = "2", StopBits.Two, If(parts(3) = "1.5", StopBits.OnePointFive, StopBits.One))
            port.Open()
        End Set
    End Property

    ''' <summary>
    ''' Returns the bytes waiting in the receive buffer (none when nothing arrived). The argument is the
    ''' control's count, where 0 means all that is waiting.
    ''' </summary>
    Public Function readBytes(count As Integer) As Byte()
        Dim waiting As Integer = port.BytesToRead
        If count > 0 AndAlso count < waiting Then waiting = count
        Dim data(waiting - 1) As Byte
        Dim read As Integer = port.Read(data, 0, waiting)
        ReDim Preserve data(read - 1)
        If NullDisgard Then data = Array.FindAll(data, Function(b) b <> 0)
        Return data
    End Function

    Public Sub writeBytes(data As Byte())
        port.Write(data, 0, data.Length)
    End Sub

End Class
