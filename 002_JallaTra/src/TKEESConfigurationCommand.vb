' Builds the ES configuration packet for one panel: the group, landing, kiosk and side numbers
' followed by a 32-byte landing matrix. Each constructor fills the numbers first, and
' CreateLandingMatrix then computes the matrix from the panel's stored-procedure rows. MapToStruct
' later packs everything into the fixed layout that TKECommandBase.XSerialize appends after the
' header. When built from a status command, the panel is first found by those four numbers, and an
' unknown panel yields an all-zero matrix.
Imports System.Data.Common
Imports System.Runtime.InteropServices


Friend Class TKEESConfigurationCommand
    Inherits TKECommandBase

    Private _groupNumber As Byte
    Property GroupNumber() As Byte
        Get
            Return _groupNumber
        End Get
        Set(value As Byte)
            _groupNumber = value
        End Set
    End Property

    Private _landingNumber As Byte
    Property LandingNumber() As Byte
        Get
            Return _landingNumber
        End Get
        Set(value As Byte)
            _landingNumber = value
        End Set
    End Property

    Private _objectNumber As Byte
    Property ObjectNumber() As Byte
        Get
            Return _objectNumber
        End Get
        Set(value As Byte)
            _objectNumber = value
        End Set
    End Property

    Private _sideFlags As Byte
    Property SideFlags() As Byte
        Get
            Return _sideFlags
        End Get
        Set(value As Byte)
            _sideFlags = value
        End Set
    End Property

    Private _dedMode As Byte
    Property DEDMode() As Byte
        Get
            Return _dedMode
        End Get
        Set(value As Byte)
            _dedMode = value
        End Set
    End Property

    ''' <summary>
    ''' The matrix is always 32 bytes. Bytes 0–15 hold one bit per landing for the front side and
    ''' bytes 16–31 the same landings for the rear side, so 128 landings fit. Every reassignment
    ''' keeps this length, which the 32-byte marshalled array requires.
    ''' </summary>
    Private _landingMatrix(31) As Byte
    ReadOnly Property LandingMatrix() As Byte()
        Get
            Return _landingMatrix
        End Get
    End Property

    Public Sub New(p As Panel)
        MyBase.New(Enums.TKECommands.ESConfiguration)
        GroupNumber = p.GroupNumber
        LandingNumber = p.Floor_Number
        ObjectNumber = p.Kiosk
        SideFlags = p.Sides

        CreateLandingMatrix(p.ID)

    End Sub

    ''' <summary>
    ''' We build this command from the ES Status Request.
    ''' </summary>
    Public Sub New(esStatus As TKEESStatusCommand)
        MyBase.New(Enums.TKECommands.ESConfiguration)
        GroupNumber = esStatus.GroupNumber
        LandingNumber = esStatus.LandingNumber
        ObjectNumber = esStatus.ObjectNumber
        SideFlags = esStatus.SideFlags

        Dim esPanelID As Guid
        ' This is the same panel lookup as in TKE.ProcessSelectedDestination, but here a miss is
        ' not fatal: esPanelID simply stays Guid.Empty.
        Using conn As DbConnection = DAL.Common.GetNewConnection, comm As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Panel.ID " &
                                                                    "FROM Panel WITH (NOLOCK) " &
                                                                    "INNER JOIN ECU WITH (NOLOCK) ON ECU.Panel_ID = Panel.ID " &
                                                                    "WHERE ECU.Kiosk = @Kiosk AND ECU.Floor_Number = @Floor_Number AND ECU.GroupNumber = @GroupNumber AND ECU.Sides = @Sides AND Panel.Type = 14 AND Panel.Deleted = 0 ",
                                                                    conn)

            comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Kiosk", DAL.DbDataType.Int, 4, ObjectNumber))
            comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DAL.DbDataType.Int, 4, LandingNumber))
            comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@GroupNumber", DAL.DbDataType.Int, 4, GroupNumber))
            comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Sides", DAL.DbDataType.Int, 4, SideFlags))
            conn.Open()
            Using dr As DbDataReader = comm.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    esPanelID = dr("ID")
                End If
            End Using
            conn.Close()
        End Using

        ' Guid.Empty means no panel matched, so every landing bit is cleared instead of computed.
        If Equals(esPanelID, Guid.Empty) Then
            ' empty landing matrix
            _landingMatrix = Enumerable.Repeat(Of Byte)(0, _landingMatrix.Length).ToArray()
        Else
            CreateLandingMatrix(esPanelID)
        End If

    End Sub

    Private Sub CreateLandingMatrix(panelID As Guid)
        ' All bits start set, and only rows returned by the stored procedure clear bits, so
        ' landings it does not return stay set.
        _landingMatrix = Enumerable.Repeat(Of Byte)(255, _landingMatrix.Length).ToArray()
        Dim dt As New DataTable
        Using cmd As DbCommand = DAL.Common.GetNewCommand("sp_GetKONEConnectedMask")
            cmd.CommandType = Data.CommandType.StoredProcedure
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, panelID))
            DAL.Common.FillDataTable(cmd, dt)
        End Using

        For Each r In dt.Rows
            ' Number is 1-based. For example, Number 11 gives idx 10, byteIDX 1, byteIDX2 17 and
            ' bitIDX 2, so the mask is 4 and bit 2 is cleared in byte 1 for front and/or byte 17
            ' for rear. Numbers must be 1 to 128 to keep byteIDX2 within the array.
            Dim idx As Integer = r("Number") - 1
            Dim byteIDX As Integer = idx \ 8
            Dim byteIDX2 As Integer = byteIDX + 16

            Dim bitIDX As Integer = idx - (byteIDX * 8)

            ' Status 1 picks the On-mode flags and any other status the Off-mode flags. Each flag
            ' clears the landing's bit in its own half only.
            If r("Status") = 1 Then
                If r("DestinationFrontOnMode") Then _landingMatrix(byteIDX) = _landingMatrix(byteIDX) And Not Math.Pow(2, bitIDX)
                If r("DestinationRearOnMode") Then _landingMatrix(byteIDX2) = _landingMatrix(byteIDX2) And Not Math.Pow(2, bitIDX)
            Else
                If r("DestinationFrontOffMode") Then _landingMatrix(byteIDX) = _landingMatrix(byteIDX) And Not Math.Pow(2, bitIDX)
                If r("DestinationRearOffMode") Then _landingMatrix(byteIDX2) = _landingMatrix(byteIDX2) And Not Math.Pow(2, bitIDX)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Pack 1 with five single bytes and a 32-byte array gives a 37-byte body, which follows the
    ''' 6-byte header for 43 bytes in total.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure EESConfigurationStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte  ' aka kiosk

        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public dedMode As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public landingMatrix As Byte()
    End Structure

    ''' <summary>
    ''' Neither constructor sets DEDMode, so it is sent as 0 unless a caller assigns it first.
    ''' </summary>
    Protected Overrides Function MapToStruct() As Byte()
        Dim oEESConfigurationStruct As New EESConfigurationStruct

        oEESConfigurationStruct.groupNumber = GroupNumber
        oEESConfigurationStruct.landingNumber = LandingNumber
        oEESConfigurationStruct.objectNumber = ObjectNumber
        oEESConfigurationStruct.sideFlags = SideFlags
        oEESConfigurationStruct.dedMode = DEDMode
        oEESConfigurationStruct.landingMatrix = LandingMatrix

        Return Serialize(oEESConfigurationStruct, Marshal.SizeOf(oEESConfigurationStruct))

    End Function

End Class
