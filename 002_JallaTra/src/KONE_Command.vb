Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' This builds the lift-call payload. With Pack 1 it is 17 bytes in field order: 5 single bytes, a
''' 4-byte userID at offset 5, 5 single bytes, a 2-byte carPreference at offset 14, and subGroup at
''' offset 16.
''' </summary>
Friend Class TKERegisterCallCommand
Inherits TKECommandBase
    ''' <summary>
    ''' Allocation system number of the group control (used when there are multiple groups. Normal value is 1.)
    ''' </summary>
    ''' <remarks></remarks>
    Private _groupNumber As Byte
    ''' <summary>
    ''' Landing or lobby number
    ''' </summary>
    ''' <remarks></remarks>
    Private _landingNumber As Byte
    ''' <summary>
    ''' Kiosk number
    ''' </summary>
    ''' <remarks></remarks>
    Private _objectNumber As Byte
    ''' <summary>
    ''' 1 = Call from front door, 2 = Call from back door, 3 call from both
    ''' </summary>
    ''' <remarks></remarks>
    Private _sideFlags As Byte
    ''' <summary>
    ''' Card swipe validity (App-specific values)
    ''' </summary>
    ''' <remarks></remarks>
    Private _swipeValidity As Byte
    ''' <summary>
    ''' Card number, from configured start bit for the configured number of bits
    ''' </summary>
    ''' <remarks></remarks>
    Private _userID As Integer
    ''' <summary>
    ''' Destination floor
    ''' </summary>
    ''' <remarks></remarks>
    Private _destinationLanding As Byte
    ''' <summary>
    ''' Destination side
    ''' </summary>
    ''' <remarks></remarks>
    Private _destinationSide As Byte
    ''' <summary>
    ''' Special requirements (0 = none; 1 = elevator call; 2 = request a service elevator)
    ''' </summary>
    ''' <remarks></remarks>
    Private _specialFeatures As Byte
    ''' <summary>
    ''' Reply elevator (0 = no preference, 255 = elevator decides, 1..16 = elevator number)
    ''' </summary>
    ''' <remarks></remarks>
    Private _selectedElevator As Byte
    ''' <summary>
    ''' Walk time to entrance (pass-through walk time in KONE elevator configuration, value range 0...199 seconds)
    ''' </summary>
    ''' <remarks></remarks>
    Private _walkTime As Byte
    ''' <summary>
    ''' Car preference is 2 bytes on the wire and sits just before subGroup in the payload.
    ''' </summary>
    Private _carPreference As Short
    ''' <summary>
    ''' Reserved for future use
    ''' </summary>
    ''' <remarks></remarks>
    Private _subGroup As Byte

    Public Property GroupNumber As Byte
        Get
            Return _groupNumber
        End Get
        Set(value As Byte)
            _groupNumber = value
        End Set
    End Property

    Public Property LandingNumber As Byte
        Get
            Return _landingNumber
        End Get
        Set(value As Byte)
            _landingNumber = value
        End Set
    End Property

    Public Property ObjectNumber As Byte
        Get
            Return _objectNumber
        End Get
        Set(value As Byte)
            _objectNumber = value
        End Set
    End Property

    Public Property SideFlags As Byte
        Get
            Return _sideFlags
        End Get
        Set(value As Byte)
            _sideFlags = value
        End Set
    End Property

    Public Property SwipeValidity As Byte
        Get
            Return _swipeValidity
        End Get
        Set(value As Byte)
            _swipeValidity = value
        End Set
    End Property

    Public Property UserID As Integer
        Get
            Return _userID
        End Get
        Set(value As Integer)
            _userID = value
        End Set
    End Property

    Public Property DestinationLanding As Byte
        Get
            Return _destinationLanding
        End Get
        Set(value As Byte)
            _destinationLanding = value
        End Set
    End Property

    Public Property DestinationSide As Byte
        Get
            Return _destinationSide
        End Get
        Set(value As Byte)
            _destinationSide = value
        End Set
    End Property

    Public Property SpecialFeatures As Byte
        Get
            Return _specialFeatures
        End Get
        Set(value As Byte)
            _specialFeatures = value
        End Set
    End Property

    Public Property SelectedElevator As Byte
        Get
            Return _selectedElevator
        End Get
        Set(value As Byte)
            _selectedElevator = value
        End Set
    End Property

    Public Property WalkTime As Byte
        Get
            Return _walkTime
        End Get
        Set(value As Byte)
            _walkTime = value
        End Set
    End Property

    Public Property CarPreference As Short
        Get
            Return _carPreference
        End Get
        Set(value As Short)
            _carPreference = value
        End Set
    End Property

    Public Property SubGroup As Byte
        Get
            Return _subGroup
        End Get
        Set(value As Byte)
            _subGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Only the panel's identity fields are copied here. The caller must set every other field
    ''' before the message is serialized.
    ''' </summary>
    Public Sub New(p As Panel)
        MyBase.New(Enums.TKECommands.RegisterCall)

        GroupNumber = p.GroupNumber
        LandingNumber = p.Floor_Number
        ObjectNumber = p.Kiosk
        SideFlags = p.Sides
    End Sub

    Protected Overrides Function MapToStruct() As Byte()
        Dim struct As New RegisterCallStruct
        struct.groupNumber = Me.GroupNumber
        struct.landingNumber = Me.LandingNumber
        struct.objectNumber = Me.ObjectNumber
        struct.sideFlags = Me.SideFlags
        struct.swipeValidity = Me.SwipeValidity
        struct.userID = Me.UserID
        struct.destinationLanding = Me.DestinationLanding
        struct.destinationSide = Me.DestinationSide
        struct.specialFeatures = Me.SpecialFeatures
        struct.selectedElevator = Me.SelectedElevator
        struct.walkTime = Me.WalkTime
        struct.carPreference = Me.CarPreference
        struct.subGroup = Me.SubGroup

        ' The length comes from Marshal.SizeOf, so it follows any change made to the structure.
        Return Serialize(struct, Marshal.SizeOf(struct))
    End Function

    ''' <summary>
    ''' Pack 1 leaves no padding, so the field order here is the byte order on the wire. Reordering,
    ''' adding or resizing a field moves every later offset.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure RegisterCallStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public swipeValidity As Byte

        ''' <summary>
        ''' Integer is signed but is sent as 4 unsigned bytes. The 32 bits are unchanged, so a card
        ''' number above 2147483647 reads back as a negative Integer.
        ''' </summary>
        <MarshalAs(UnmanagedType.U4)>
        Public userID As Integer

        <MarshalAs(UnmanagedType.U1)>
        Public destinationLanding As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public destinationSide As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public specialFeatures As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public selectedElevator As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public walkTime As Byte

        ''' <summary>
        ''' Short is signed but is sent as U2. Values above 32767 must be stored as their negative
        ''' 16-bit equivalent.
        ''' </summary>
        <MarshalAs(UnmanagedType.U2)>
        Public carPreference As Short

        <MarshalAs(UnmanagedType.U1)>
        Public subGroup As Byte

    End Structure
End Class
''' <summary>
''' This reads or builds a 5-byte status payload: group, landing, kiosk, sides and one status byte,
''' with no padding.
''' </summary>
Friend Class TKEESStatusCommand
Inherits TKECommandBase
    ''' <summary>
    ''' Allocation system number of the group control (used when there are multiple groups. Normal value is 1.)
    ''' </summary>
    ''' <remarks></remarks>
    Private _groupNumber As Byte
    ''' <summary>
    ''' Landing or lobby number
    ''' </summary>
    ''' <remarks></remarks>
    Private _landingNumber As Byte
    ''' <summary>
    ''' Kiosk number
    ''' </summary>
    ''' <remarks></remarks>
    Private _objectNumber As Byte
    ''' <summary>
    ''' 1 = Call from front door, 2 = Call from back door, 3 call from both
    ''' </summary>
    ''' <remarks></remarks>
    Private _sideFlags As Byte
    ''' <summary>
    ''' Status of the object
    ''' </summary>
    ''' <remarks></remarks>
    Private _status As Byte

    Public Property GroupNumber As Byte
        Get
            Return _groupNumber
        End Get
        Set(value As Byte)
            _groupNumber = value
        End Set
    End Property

    Public Property LandingNumber As Byte
        Get
            Return _landingNumber
        End Get
        Set(value As Byte)
            _landingNumber = value
        End Set
    End Property

    Public Property ObjectNumber As Byte
        Get
            Return _objectNumber
        End Get
        Set(value As Byte)
            _objectNumber = value
        End Set
    End Property

    Public Property SideFlags As Byte
        Get
            Return _sideFlags
        End Get
        Set(value As Byte)
            _sideFlags = value
        End Set
    End Property

    Public Property Status As Byte
        Get
            Return _status
        End Get
        Set(value As Byte)
            _status = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor to prepare a NEW command
    ''' </summary>
    Public Sub New()
        MyBase.New(Enums.TKECommands.ESStatus)


    End Sub

    ''' <summary>
    ''' Constructor with data as parameter to return the correct data structure
    ''' </summary>
    Public Sub New(data As Byte())
        MyBase.New(Enums.TKECommands.ESStatus)

        XDeSerialize(data)
    End Sub

    ''' <summary>
    ''' Split the data array into two arrays base on the type
    ''' </summary>
    ''' <param name="data"></param>
    Private Function XDeSerialize(data() As Byte) As Boolean
        Try
            Dim parent As New HeaderStruct
            Dim s As New ESStatusStruct

            ' The input must hold at least one full header followed by one full payload. Shorter
            ' input returns False before any field is touched.
            If data.Length < Marshal.SizeOf(parent) + Marshal.SizeOf(s) Then
                Return False
            End If

            ' Both buffers are sized from the structures. Header bytes come first in data and the
            ' payload follows straight after them.
            Dim headerBuffer(Marshal.SizeOf(parent) - 1) As Byte
            Dim dataBuffer(Marshal.SizeOf(s) - 1) As Byte
            For i = 0 To Marshal.SizeOf(parent) - 1
                headerBuffer(i) = data(i)
            Next
            ' Copying runs to the end of dataBuffer. Any bytes after header plus payload are
            ' ignored.
            For i = headerBuffer.Length To headerBuffer.Length + dataBuffer.Length - 1
                dataBuffer(i - headerBuffer.Length) = data(i)
            Next
            ' The header is parsed and mapped before the payload. If the payload step throws, the
            ' header attributes are already filled.
            DeSerialize(headerBuffer, headerBuffer.Length, parent.GetType, parent)
            HeaderMapToAttributs(parent)
            DeSerialize(dataBuffer, dataBuffer.Length, s.GetType, s)
            MapToAttributs(s)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Protected Overrides Function MapToStruct() As Byte()
        Dim struct As New ESStatusStruct
        struct.groupNumber = Me.GroupNumber
        struct.landingNumber = Me.LandingNumber
        struct.objectNumber = Me.ObjectNumber
        struct.sideFlags = Me.SideFlags
        struct.status = Me.Status

        Return Serialize(struct, Marshal.SizeOf(struct))
    End Function

    Private Sub MapToAttributs(status As ESStatusStruct)
        _groupNumber = status.groupNumber
        _landingNumber = status.landingNumber
        _objectNumber = status.objectNumber
        _sideFlags = status.sideFlags
        _status = status.status

    End Sub

    ''' <summary>
    ''' There is no padding here, so the payload is exactly 5 bytes in this order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure ESStatusStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public status As Byte

    End Structure
End Class
''' <summary>
''' This reads or builds an 11-byte dispatch payload. Four single bytes come first, then a 4-byte
''' userID at offset 4, then destination landing, destination side and allocation at offsets 8 to
''' 10.
''' </summary>
Friend Class TKEDispatchEventCommand
Inherits TKECommandBase
    ''' <summary>
    ''' Allocation system number of the group control (used when there are multiple groups. Normal value is 1.)
    ''' </summary>
    ''' <remarks></remarks>
    Private _groupNumber As Byte
    ''' <summary>
    ''' Landing or lobby number
    ''' </summary>
    ''' <remarks></remarks>
    Private _landingNumber As Byte
    ''' <summary>
    ''' Kiosk number
    ''' </summary>
    ''' <remarks></remarks>
    Private _objectNumber As Byte
    ''' <summary>
    ''' 1 = Call from front door, 2 = Call from back door, 3 call from both
    ''' </summary>
    ''' <remarks></remarks>
    Private _sideFlags As Byte
    ''' <summary>
    ''' Card number (32-bit), from configured start bit for the configured number of bits
    ''' </summary>
    ''' <remarks></remarks>
    Private _userID As Integer
    ''' <summary>
    ''' Destination floor landing
    ''' </summary>
    ''' <remarks></remarks>
    Private _destinationLanding As Byte
    ''' <summary>
    ''' Destination floor side
    ''' </summary>
    ''' <remarks></remarks>
    Private _destinationSide As Byte
    ''' <summary>
    ''' serving elevator
    ''' </summary>
    ''' <remarks></remarks>
    Private _allocation As Byte

    Public Property GroupNumber As Byte
        Get
            Return _groupNumber
        End Get
        Set(value As Byte)
            _groupNumber = value
        End Set
    End Property

    Public Property LandingNumber As Byte
        Get
            Return _landingNumber
        End Get
        Set(value As Byte)
            _landingNumber = value
        End Set
    End Property

    Public Property ObjectNumber As Byte
        Get
            Return _objectNumber
        End Get
        Set(value As Byte)
            _objectNumber = value
        End Set
    End Property

    Public Property SideFlags As Byte
        Get
            Return _sideFlags
        End Get
        Set(value As Byte)
            _sideFlags = value
        End Set
    End Property

    Public Property UserID As Integer
        Get
            Return _userID
        End Get
        Set(value As Integer)
            _userID = value
        End Set
    End Property

    Public Property DestinationLanding As Byte
        Get
            Return _destinationLanding
        End Get
        Set(value As Byte)
            _destinationLanding = value
        End Set
    End Property

    Public Property DestinationSide As Byte
        Get
            Return _destinationSide
        End Get
        Set(value As Byte)
            _destinationSide = value
        End Set
    End Property

    Public Property Allocation As Byte
        Get
            Return _allocation
        End Get
        Set(value As Byte)
            _allocation = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor to prepare a NEW command
    ''' </summary>
    Public Sub New()
        MyBase.New(Enums.TKECommands.DispatchEvent)


    End Sub

    ''' <summary>
    ''' Constructor with data as parameter to return the correct data structure
    ''' </summary>
    Public Sub New(data As Byte())
        MyBase.New(Enums.TKECommands.DispatchEvent)

        XDeSerialize(data)
    End Sub

    ''' <summary>
    ''' Split the data array into two arrays base on the type
    ''' </summary>
    ''' <param name="data"></param>
    Private Function XDeSerialize(data() As Byte) As Boolean
        Try
            Dim parent As New HeaderStruct
            Dim s As New DispatchEventStruct

            If data.Length < Marshal.SizeOf(parent) + Marshal.SizeOf(s) Then
                Return False
            End If

            Dim headerBuffer(Marshal.SizeOf(parent) - 1) As Byte
            Dim dataBuffer(Marshal.SizeOf(s) - 1) As Byte
            For i = 0 To Marshal.SizeOf(parent) - 1
                headerBuffer(i) = data(i)
            Next
            For i = headerBuffer.Length To headerBuffer.Length + dataBuffer.Length - 1
                dataBuffer(i - headerBuffer.Length) = data(i)
            Next
            DeSerialize(headerBuffer, headerBuffer.Length, parent.GetType, parent)
            HeaderMapToAttributs(parent)
            DeSerialize(dataBuffer, dataBuffer.Length, s.GetType, s)
            MapToAttributs(s)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Protected Overrides Function MapToStruct() As Byte()
        Dim struct As New DispatchEventStruct
        struct.groupNumber = Me.GroupNumber
        struct.landingNumber = Me.LandingNumber
        struct.objectNumber = Me.ObjectNumber
        struct.sideFlags = Me.SideFlags
        struct.userID = Me.UserID
        struct.destinationLanding = Me.DestinationLanding
        struct.destinationSide = Me.DestinationSide

        Return Serialize(struct, Marshal.SizeOf(struct))
    End Function

    Private Sub MapToAttributs(dispatch As DispatchEventStruct)
        _groupNumber = dispatch.groupNumber
        _landingNumber = dispatch.landingNumber
        _objectNumber = dispatch.objectNumber
        _sideFlags = dispatch.sideFlags
        _userID = dispatch.userID
        _destinationLanding = dispatch.destinationLanding
        _destinationSide = dispatch.destinationSide
        _allocation = dispatch.allocation
    End Sub

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure DispatchEventStruct
        ''' <summary>
        ''' With Pack 1 this field order is the wire order. Changing it moves userID and every later
        ''' offset.
        ''' </summary>
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte

        ''' <summary>
        ''' This Integer goes out as 4 unsigned bytes, so a card number above 2147483647 reads back
        ''' as negative.
        ''' </summary>
        <MarshalAs(UnmanagedType.U4)>
        Public userID As Integer

        <MarshalAs(UnmanagedType.U1)>
        Public destinationLanding As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public destinationSide As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public allocation As Byte

    End Structure
End Class
''' <summary>
''' This message carries a card swipe and the floors that card may reach. With Pack 1 the payload is
''' 45 bytes: 5 single bytes, a 4-byte userID at offset 5, a 32-byte landing matrix at offset 9, 2
''' single bytes, then a 2-byte carPreference.
''' </summary>
Friend Class TKECardSwipeCommand
Inherits TKECommandBase
    ''' <summary>
    ''' Allocation system number of the group control (used when there are multiple groups. Normal value is 1.)
    ''' </summary>
    ''' <remarks></remarks>
    Private _groupNumber As Byte
    ''' <summary>
    ''' Landing or lobby number
    ''' </summary>
    ''' <remarks></remarks>
    Private _landingNumber As Byte
    ''' <summary>
    ''' Kiosk number
    ''' </summary>
    ''' <remarks></remarks>
    Private _objectNumber As Byte
    ''' <summary>
    ''' 1 = Call from front door, 2 = Call from back door, 3 call from both
    ''' </summary>
    ''' <remarks></remarks>
    Private _sideFlags As Byte
    ''' <summary>
    ''' Card swipe validity (App-specific values) True = Access granted
    ''' </summary>
    ''' <remarks></remarks>
    Private _swipeValidity As Byte
    ''' <summary>
    ''' Card number (32-bit), from configured start bit for the configured number of bits
    ''' </summary>
    ''' <remarks></remarks>
    Private _userID As Integer
    ''' <summary>
    ''' Permitted floors
    ''' </summary>
    ''' <remarks></remarks>
    Private _landingMatrix(31) As Byte
    ''' <summary>
    ''' Special requirements (0 = none; 1 = elevator call; 2 = request a service elevator)
    ''' </summary>
    ''' <remarks></remarks>
    Private _specialFeatures As Byte
    ''' <summary>
    ''' Reply elevator (0 = no preference, 255 = elevator decides, 1..16 = elevator number)
    ''' </summary>
    ''' <remarks></remarks>
    Private _selectedElevator As Byte
    Private _carPreference As Short

    Public Property GroupNumber As Byte
        Get
            Return _groupNumber
        End Get
        Set(value As Byte)
            _groupNumber = value
        End Set
    End Property

    Public Property LandingNumber As Byte
        Get
            Return _landingNumber
        End Get
        Set(value As Byte)
            _landingNumber = value
        End Set
    End Property

    Public Property ObjectNumber As Byte
        Get
            Return _objectNumber
        End Get
        Set(value As Byte)
            _objectNumber = value
        End Set
    End Property

    Public Property SideFlags As Byte
        Get
            Return _sideFlags
        End Get
        Set(value As Byte)
            _sideFlags = value
        End Set
    End Property

    Public Property SwipeValidity As Byte
        Get
            Return _swipeValidity
        End Get
        Set(value As Byte)
            _swipeValidity = value
        End Set
    End Property

    Public Property UserID As Integer
        Get
            Return _userID
        End Get
        Set(value As Integer)
            _userID = value
        End Set
    End Property

    ''' <summary>
    ''' This returns the field itself, not a copy. Changing its bytes changes the next serialized
    ''' message.
    ''' </summary>
    Public ReadOnly Property LandingMatrix As Byte()
        Get
            Return _landingMatrix
        End Get
    End Property

    Public Property SpecialFeatures As Byte
        Get
            Return _specialFeatures
        End Get
        Set(value As Byte)
            _specialFeatures = value
        End Set
    End Property

    Public Property SelectedElevator As Byte
        Get
            Return _selectedElevator
        End Get
        Set(value As Byte)
            _selectedElevator = value
        End Set
    End Property

    Public Property CarPreference As Short
        Get
            Return _carPreference
        End Get
        Set(value As Short)
            _carPreference = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor to prepare a NEW command
    ''' </summary>
    Public Sub New(Cred_ID As Guid, userID As Integer, p As Panel)
        ' Group, landing, kiosk and sides come from the panel, and the card number comes from the
        ' caller. Swipe validity, special features, selected elevator and car preference stay 0
        ' unless set afterwards.
        MyBase.New(Enums.TKECommands.CardSwipe)

        GroupNumber = p.GroupNumber
        LandingNumber = p.Floor_Number
        ObjectNumber = p.Kiosk
        SideFlags = p.Sides
        Me.UserID = userID

        ' Every bit starts set before any row is applied. If the procedure returns no rows, all 32
        ' bytes go out as 0xFF and no floor is marked.
        _landingMatrix = Enumerable.Repeat(Of Byte)(255, _landingMatrix.Length).ToArray

        Dim dt As New DataTable()
        ' The procedure must return Number, DF and DR columns. DF and DR are read as Booleans, so
        ' each must convert to True or False.
        Using cmd As DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            cmd.CommandType = Data.CommandType.StoredProcedure
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, p.Site_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DAL.DbDataType.UniqueIdentifier, 16, Cred_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, p.ID))
            DAL.Common.FillDataTable(cmd, dt)
        End Using


        For Each dr In dt.Rows
            ' Number is treated as 1-based. Both halves stay in range only for Number 1..128,
            ' because byte 15 bit 7 is floor 128. A higher Number pushes the DF write into the DR
            ' half, and then the DR index runs past byte 31.
            Dim iFloor As Integer = dr("Number") - 1

            Dim iMatrixIndex = iFloor \ 8
            Dim iRequestedMatrix = iMatrixIndex + 16
            Dim iOffset = iFloor - (iMatrixIndex * 8)

            ' Each row clears one bit, so a cleared bit marks a floor and a set bit leaves it
            ' unmarked. The DF column writes into bytes 0..15 and the DR column into bytes 16..31.
            ' For example, Number 11 gives iFloor 10, byte 1, bit 2, and 255 And Not 4 = 251
            ' (0xFB). With DR set, byte 17 gets the same change.
            If dr("DF") Then _landingMatrix(iMatrixIndex) = _landingMatrix(iMatrixIndex) And Not (2 ^ iOffset) '- Everything except the Allowed Bit.
            ' 2 ^ iOffset is a Double. Both Not and the store back into a Byte depend on implicit
            ' conversions, so this line needs Option Strict Off. The masked result is always
            ' 0..255.
            If dr("DR") Then _landingMatrix(iRequestedMatrix) = _landingMatrix(iRequestedMatrix) And Not (2 ^ iOffset) '- Everything except the Allowed Bit.
        Next
    End Sub

    ''' <summary>
    ''' Constructor with data as parameter to return the correct data structure
    ''' </summary>
    Public Sub New(data As Byte())
        MyBase.New(Enums.TKECommands.CardSwipe)

        ' The Boolean from XDeSerialize is not checked. On short or failed input the properties
        ' keep their defaults, and header values may already be set.
        XDeSerialize(data)
    End Sub

    ''' <summary>
    ''' Split the data array into two arrays base on the type
    ''' </summary>
    ''' <param name="data"></param>
    Private Function XDeSerialize(data() As Byte) As Boolean
        Try
            Dim parent As New HeaderStruct
            Dim s As New CardSwipeStruct

            If data.Length < Marshal.SizeOf(parent) + Marshal.SizeOf(s) Then
                Return False
            End If

            Dim headerBuffer(Marshal.SizeOf(parent) - 1) As Byte
            Dim dataBuffer(Marshal.SizeOf(s) - 1) As Byte
            For i = 0 To Marshal.SizeOf(parent) - 1
                headerBuffer(i) = data(i)
            Next
            For i = headerBuffer.Length To headerBuffer.Length + dataBuffer.Length - 1
                dataBuffer(i - headerBuffer.Length) = data(i)
            Next
            DeSerialize(headerBuffer, headerBuffer.Length, parent.GetType, parent)
            HeaderMapToAttributs(parent)
            DeSerialize(dataBuffer, dataBuffer.Length, s.GetType, s)
            MapToAttributs(s)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Protected Overrides Function MapToStruct() As Byte()
        Dim struct As New CardSwipeStruct
        struct.groupNumber = Me.GroupNumber
        struct.landingNumber = Me.LandingNumber
        struct.objectNumber = Me.ObjectNumber
        struct.sideFlags = Me.SideFlags
        struct.swipeValidity = Me.SwipeValidity
        struct.userID = Me.UserID
        struct.landingMatrix = Me.LandingMatrix
        struct.specialFeatures = Me.SpecialFeatures
        struct.selectedElevator = Me.SelectedElevator
        struct.carPreference = Me.CarPreference

        Return Serialize(struct, Marshal.SizeOf(struct))
    End Function

    Private Sub MapToAttributs(swipe As CardSwipeStruct)
        _groupNumber = swipe.groupNumber
        _landingNumber = swipe.landingNumber
        _objectNumber = swipe.objectNumber
        _sideFlags = swipe.sideFlags
        _swipeValidity = swipe.swipeValidity
        _userID = swipe.userID
        ' This replaces the whole array with the one read from the message. It has 32 entries
        ' because of the ByValArray size.
        _landingMatrix = swipe.landingMatrix
        _specialFeatures = swipe.specialFeatures
        _selectedElevator = swipe.selectedElevator
        _carPreference = swipe.carPreference
    End Sub

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.AppendLine(String.Format("Group: {0}", GroupNumber))
        sb.AppendLine(String.Format("Floor: {0}", LandingNumber))
        sb.AppendLine(String.Format("Kiosk: {0}", ObjectNumber))
        sb.AppendLine(String.Format("User: {0}", UserID))
        ' BitConverter prints the 32 bytes as dash-separated hex pairs, for example FF-FB-FF. A
        ' floor shows as a byte below FF.
        sb.AppendLine(String.Format("Access: {0}", BitConverter.ToString(LandingMatrix)))
        Return sb.ToString
    End Function

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure CardSwipeStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public swipeValidity As Byte

        <MarshalAs(UnmanagedType.U4)>
        Public userID As Integer

        ''' <summary>
        ''' SizeConst 32 fixes the wire length of the matrix. The array put into this field must
        ''' have 32 entries to match.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public landingMatrix As Byte()

        <MarshalAs(UnmanagedType.U1)>
        Public specialFeatures As Byte

        <MarshalAs(UnmanagedType.U1)>
        Public selectedElevator As Byte

        <MarshalAs(UnmanagedType.U2)>
        Public carPreference As Short
    End Structure
End Class
