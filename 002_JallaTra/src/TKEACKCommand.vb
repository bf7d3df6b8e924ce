' Builds the acknowledgement packet. TKECommandBase.XSerialize writes the 6-byte header (packet
' ID, ACKNAK type), and MapToStruct appends the single Response byte, giving 7 bytes.
Imports System.Runtime.InteropServices


Public Class TKEACKCommand
    Inherits TKECommandBase

    Private _response As Byte
    Property Response() As Byte
        Get
            Return _response
        End Get
        Set(value As Byte)
            _response = value
        End Set
    End Property

    Sub New()
        MyBase.New(Enums.TKECommands.ACKNAK)
    End Sub

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure ACKStruct
        <MarshalAs(UnmanagedType.U1)>
        Public response As Byte
    End Structure
    Protected Overrides Function MapToStruct() As Byte()
        Dim oACKStruct As New ACKStruct
        oACKStruct.response = _response

        Return Serialize(oACKStruct, Marshal.SizeOf(oACKStruct))
    End Function

End Class
