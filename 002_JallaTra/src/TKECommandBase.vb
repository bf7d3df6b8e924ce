Imports System.Runtime.InteropServices


''' <summary>
''' Every message is a packed six-byte header (packet ID U4, command type U2) followed by the bytes
''' that the subclass's MapToStruct returns.
''' </summary>
Public MustInherit Class TKECommandBase

    Private _packetID As Integer
    Property PacketID() As Integer
        Get
            Return Me._packetID
        End Get
        Set(ByVal Value As Integer)
            Me._packetID = Value
        End Set
    End Property

    Private _cmdType As Enums.TKECommands
    ReadOnly Property CommandType() As Enums.TKECommands
        Get
            Return Me._cmdType
        End Get
    End Property

    Protected MustOverride Function MapToStruct() As Byte()
    Public Sub New(ByVal cmdType As Enums.TKECommands)
        Me._cmdType = cmdType
    End Sub

    ''' <summary>
    ''' Binary serialization of the current command object: the header followed by the data fields
    ''' </summary>
    Public Function XSerialize() As Byte()
        Dim AByteArray As Byte()

        AByteArray = Nothing

        Dim headerbytes As Byte() = Me.XSerializeRequestHeader()
        Dim datafieldbytes As Byte() = Me.MapToStruct()

        ' ReDim takes an upper bound, so this yields exactly header length plus data length. If
        ' either Serialize call returned Nothing, .Length throws here.
        ReDim AByteArray(headerbytes.Length + datafieldbytes.Length - 1)
        headerbytes.CopyTo(AByteArray, 0)
        datafieldbytes.CopyTo(AByteArray, headerbytes.Length)

        Return AByteArray

    End Function

    ''' <summary>Generic function for serializing any object type</summary>
    ''' <param name="AStruct">Object value to be serialized into the byte array</param>
    ''' <returns>serialized object value</returns>
    Public Shared Function Serialize(ByVal AStruct As Object, ByVal structLen As Integer) As Byte()
        Try
            ' Any failure, including a marshalling error, makes this return Nothing instead of
            ' throwing. Callers must treat Nothing as a failed serialization.
            Dim handlerPTR As IntPtr = Marshal.AllocHGlobal(structLen)
            If (handlerPTR = IntPtr.Zero) Then
                Throw New Exception("Unable to allocate memory to marshal " & AStruct.ToString())
            End If
            ' False is correct because the block is freshly allocated and holds no earlier
            ' structure to release.
            Marshal.StructureToPtr(AStruct, handlerPTR, False)

            Dim ByteArr As Byte() = New Byte(structLen - 1) {}

            Marshal.Copy(handlerPTR, ByteArr, 0, structLen)
            Marshal.FreeHGlobal(handlerPTR)

            Return ByteArr
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Generic function for deserializing any object type</summary>
    ''' <param name="MyByteArray">Serialized value of struct object as byte array</param>
    ''' <param name="structLen">Best to put the Marshal.SizeOf value to this parameter</param>
    ''' <param name="structType">Type information of the Structured Class</param>
    ''' <param name="DestObj">DeSerialized object of its original type</param>
    Public Sub DeSerialize(ByRef MyByteArray As Byte(), ByVal structLen As Integer, ByVal structType As Type, ByRef DestObj As Object)
        ' MyByteArray must hold at least structLen bytes or Marshal.Copy throws. Exceptions are
        ' passed to the caller, unlike Serialize.
        Dim handlerPTR1 As IntPtr = Marshal.AllocHGlobal(structLen)
        Try
            Marshal.Copy(MyByteArray, 0, handlerPTR1, structLen)
            DestObj = Marshal.PtrToStructure(handlerPTR1, structType)
        Catch e As Exception
            Throw e
        Finally
            Marshal.FreeHGlobal(handlerPTR1)
        End Try
    End Sub

    ''' <summary>
    ''' Pack:=1 keeps the header at six bytes. Multi-byte fields use the machine's byte order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Protected Friend Structure HeaderStruct
        <MarshalAs(UnmanagedType.U4)>
        Public packetID As Integer

        <MarshalAs(UnmanagedType.U2)>
        Public CmdType As UShort
    End Structure

    Private Function XSerializeRequestHeader() As Byte()

        Dim oHeaderStruct As New HeaderStruct

        oHeaderStruct.packetID = Me.PacketID
        ' The enum value is narrowed to UShort, so command values must lie within 0-65535.
        oHeaderStruct.CmdType = Me.CommandType

        Return Serialize(oHeaderStruct, Marshal.SizeOf(oHeaderStruct))

    End Function

    Protected Friend Sub HeaderMapToAttributs(ByVal header As HeaderStruct)

        Me._packetID = header.packetID
        ' The cast does not check that the value is a defined TKECommands member.
        Me._cmdType = CType(header.CmdType, Enums.TKECommands)

    End Sub


End Class
