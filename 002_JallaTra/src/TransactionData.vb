''' <summary>
''' Turns a device transaction record into typed fields: device type, transaction type, device
''' number, card number, timestamp, credential GUID and, for one layout, a site number. The string
''' constructor treats each character as one byte and picks the layout by length, decoding slices
''' through AscB, ConstructDate and ConstructID. The byte-array constructor decodes only lengths
''' other than 29 and 34. It marshals the bytes into OldTransactionStruct and copies them across
''' with MapToAttributs. TimeStampToUTC then converts the decoded time to UTC for a named time zone.
''' </summary>
Class TransactionData

  ''' <summary>
  ''' Pack:=1 sequential layout of 3 header bytes, 8 card bytes, 7 time bytes including milliseconds
  ''' and 16 credential bytes, 34 bytes in all. These are the same offsets the string constructor
  ''' reads for a 34-character record.
  ''' </summary>
  <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
  Private Structure MSTransactionStruct
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public DeviceType As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public TransactionType As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public DeviceNumber As Byte

    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> _
    Public CardNumber() As Byte

    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Hours As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Minutes As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Seconds As Byte

    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Day As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Month As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Year As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Milliseconds As Byte

    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)> _
    Public CredentialID() As Byte

  End Structure

  ''' <summary>
  ''' Same layout without the milliseconds byte and with the card number as text, 33 bytes in all;
  ''' Marshal.SizeOf of this struct sets how many bytes DeSerializeOldTransaction needs.
  ''' </summary>
  <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Private Structure OldTransactionStruct
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public DeviceType As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public TransactionType As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public DeviceNumber As Byte

    ''' <summary>
    ''' ByValTStr reads the 8 card bytes as characters, so this card number arrives as text rather
    ''' than as the hex digits the string constructor builds.
    ''' </summary>
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8)> _
    Public CardNumber As String

    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Hours As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Minutes As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Seconds As Byte

    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Day As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Month As Byte
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> _
    Public Year As Byte

    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)> _
    Public CredentialID() As Byte
  End Structure

  Private _deviceType As Byte
  Private _transactionType As Byte
  Private _deviceNumber As Byte
  Private _timeStamp As DateTime
  Private _cardNumber As String
  ''' <summary>
  ''' Left at Guid.Empty by 29-character strings, by the byte-array path, and by ConstructID on
  ''' unparsable or all-0x20 input.
  ''' </summary>
  Private _cardID As Guid
  ''' <summary>
  ''' Set only from 29-character strings; every other path leaves it 0.
  ''' </summary>
  Private _settingsSiteNumber As Integer

  Public Property DeviceType() As Byte
    Get
      Return Me._deviceType
    End Get
    Set(value As Byte)
      Me._deviceType = value
    End Set
  End Property

  Public Property TransactionType() As Byte
    Get
      Return Me._transactionType
    End Get
    Set(value As Byte)
      Me._transactionType = value
    End Set
  End Property

  Public Property DeviceNumber() As Byte
    Get
      Return Me._deviceNumber
    End Get
    Set(value As Byte)
      Me._deviceNumber = value
    End Set
  End Property

  Public Property TimeStamp() As DateTime
    Get
      Return Me._timeStamp
    End Get
    Set(value As DateTime)
      Me._timeStamp = value
    End Set
  End Property

  Public Property CardNumber() As String
    Get
      Return Me._cardNumber
    End Get
    Set(value As String)
      Me._cardNumber = value
    End Set
  End Property

  Public Property CredentialID() As Guid
    Get
      Return Me._cardID
    End Get
    Set(value As Guid)
      Me._cardID = value
    End Set
  End Property

  Public ReadOnly Property SettingSiteNumber As Integer
    Get
      Return Me._settingsSiteNumber
    End Get
  End Property

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Each character stands for one byte, its low byte via AscB. Mid positions are 1-based, so
  ''' position 4 is the fourth byte, and the record length alone decides the layout.
  ''' </summary>
  Public Sub New(ByVal data As String)
    Me._deviceType = AscB(Mid(data, 1, 1))
    Me._transactionType = AscB(Mid(data, 2, 1))
    Me._deviceNumber = AscB(Mid(data, 3, 1))

    Select Case data.Length
      ' 34 characters: card bytes 4-11, seven time bytes at 12-18 including milliseconds,
      ' credential at 19-34.
      Case 34

        ' For transaction type 7 only bytes 9-11 count, read as a big-endian 24-bit number and
        ' stored as decimal text: bytes 01 02 03 give &H010203 = 66051, so CardNumber is "66051".
        If Me._transactionType = 7 Then
          Me._cardNumber = CInt("&H" & Hex(AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 11, 1))).PadLeft(2, "0"))
        Else
          ' Other types get bytes 4-11 as 16 uppercase hex digits; PadLeft keeps each byte two
          ' digits wide, so byte 0x0A becomes "0A" rather than "A".
          Me._cardNumber = Hex(AscB(Mid(data, 4, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 5, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 6, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 7, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 8, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 11, 1))).PadLeft(2, "0")
        End If

        Me._timeStamp = Me.ConstructDate(Mid(data, 12, 7))

        Me._cardID = Me.ConstructID(Mid(data, 19, 16))
      ' 29 characters: 17 card bytes at 4-20, a site number at 21-23, and six time bytes at 24-29
      ' without milliseconds. There is no credential, so _cardID stays Guid.Empty.
      Case 29
        If Me._transactionType = 7 Then
          Me._cardNumber = CInt("&H" & Hex(AscB(Mid(data, 18, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 19, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 20, 1))).PadLeft(2, "0"))
        Else
          ' Bytes 4-20 give 34 hex digits, against 16 in the other layouts.
          Me._cardNumber = Hex(AscB(Mid(data, 4, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 5, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 6, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 7, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 8, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 11, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 12, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 13, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 14, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 15, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 16, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 17, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 18, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 19, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 20, 1))).PadLeft(2, "0")
        End If
        ' Same big-endian 24-bit reading as the type-7 card number, so the site number ranges from
        ' 0 to 16777215.
        Me._settingsSiteNumber = CInt("&H" & Hex(AscB(Mid(data, 21, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 22, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 23, 1))).PadLeft(2, "0"))
        Me._timeStamp = Me.ConstructDate(Mid(data, 24, 6))

      Case Else
        ' Any other length uses the 34-character offsets minus the milliseconds byte, so a full
        ' record is 33 characters. A shorter string leaves ConstructID fewer than 32 hex digits,
        ' and the credential falls back to Guid.Empty.
        If Me._transactionType = 7 Then
          Me._cardNumber = CInt("&H" & Hex(AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 11, 1))).PadLeft(2, "0"))
        Else
          Me._cardNumber = Hex(AscB(Mid(data, 4, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 5, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 6, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 7, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 8, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(AscB(Mid(data, 11, 1))).PadLeft(2, "0")
        End If

        Me._timeStamp = Me.ConstructDate(Mid(data, 12, 6))

        Me._cardID = Me.ConstructID(Mid(data, 18, 16))

    End Select

  End Sub

  ''' <summary>
  ''' Lengths 29 and 34 set no field, so the object keeps its default values; only other lengths are
  ''' decoded, through OldTransactionStruct.
  ''' </summary>
  Public Sub New(data() As Byte)
    Select Case data.Length
      Case 29
        '' transaction mit serial settingsNumber (workaround to no break firmdware, only use 9 digits)
      Case 34
      ' transaction with new firmware  CredentialID
      Case Else
        ' The Boolean result is not checked: data shorter than 33 bytes or a marshaling error
        ' leave every field at its default.
        DeSerializeOldTransaction(data)
    End Select
  End Sub

  Private Function DeSerializeOldTransaction(data() As Byte) As Boolean
    Try
      Dim ts As New OldTransactionStruct
      Dim structLen = System.Runtime.InteropServices.Marshal.SizeOf(ts)

      ' Too short to fill the struct, so no field is touched.
      If data.Length < structLen Then
        Return False
      End If

      ' Only the first structLen bytes are copied, so any bytes past the 33rd are ignored.
      Dim myByteArray(structLen - 1) As Byte

      For i As Integer = 0 To structLen - 1
        myByteArray(i) = data(i)
      Next i

      Dim obj As Object

      ' DeSerialize returns its result through a ByRef Object, so the struct is boxed here and
      ' unboxed again below.
      obj = ts
      DeSerialize(myByteArray, myByteArray.Length, ts.GetType(), obj)

      ts = CType(obj, OldTransactionStruct)

      MapToAttributs(ts)


    Catch ex As Exception
      Console.WriteLine(ex.ToString())
      Return False
    End Try

    Return True

  End Function

  ''' <summary>
  ''' Copies the bytes into a newly allocated unmanaged buffer, and PtrToStructure builds a new
  ''' boxed instance of structType from it. structLen must not exceed MyByteArray's length, or
  ''' Marshal.Copy throws.
  ''' </summary>
  Private Sub DeSerialize(ByRef MyByteArray() As Byte, ByVal structLen As Integer, ByVal structType As Type, ByRef DestObj As Object)
    Dim typeptr As System.IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(structLen)
    Try
      System.Runtime.InteropServices.Marshal.Copy(MyByteArray, 0, typeptr, structLen)
      DestObj = System.Runtime.InteropServices.Marshal.PtrToStructure(typeptr, structType)
    Catch ex As Exception
      Throw ex
    Finally
      ' Runs on success and on failure, so the unmanaged buffer is released even when
      ' PtrToStructure throws.
      System.Runtime.InteropServices.Marshal.FreeHGlobal(typeptr)
    End Try

  End Sub

  Private Sub MapToAttributs(oldTransStruct As OldTransactionStruct)
    _deviceType = oldTransStruct.DeviceType
    _transactionType = oldTransStruct.TransactionType
    _deviceNumber = oldTransStruct.DeviceNumber
    ' The struct's time fields are not read; the stamp is the local time of decoding with Local
    ' kind, which sends TimeStampToUTC down its ToUniversalTime path.
    _timeStamp = Date.Now
    _cardNumber = oldTransStruct.CardNumber
    _cardID = Guid.Empty
  End Sub


  ''' <summary>
  ''' Unicode encoding is UTF-16 little-endian, so the first byte is the character's low byte:
  ''' U+0041 and U+0141 both give 0x41.
  ''' </summary>
  Private Function AscB(ByVal value As Char) As Byte
    Dim bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(value)
    Return bytes.First
  End Function

  Private Function ConstructDate(ByVal dateData As String) As DateTime
    Dim result As DateTime

    Try

      ' Each byte is rendered as hex text and then converted back to Byte as decimal, so the
      ' fields are read as binary-coded decimal: 0x23 becomes "23" and then 23. A byte with a hex
      ' letter, such as 0x1A, fails the conversion and the whole stamp falls back.
      Dim hours As Byte = Hex(AscB(Mid(dateData, 1, 1)))
      Dim minutes As Byte = Hex(AscB(Mid(dateData, 2, 1)))
      Dim seconds As Byte = Hex(AscB(Mid(dateData, 3, 1)))
      Dim day As Byte = Hex(AscB(Mid(dateData, 4, 1)))
      Dim month As Byte = Hex(AscB(Mid(dateData, 5, 1)))
      Dim year As Byte = Hex(AscB(Mid(dateData, 6, 1)))
      Dim milliseconds As Byte = 0

      If dateData.Length >= 7 Then
        ' Milliseconds are the raw byte value, not BCD, so 0x32 gives 50 and the range is 0-255.
        milliseconds = AscB(Mid(dateData, 7, 1))
      End If

      ' Year bytes count from 2000. An impossible value such as month 13, or day 31 in a 30-day
      ' month, makes the constructor throw and lands in the fallback.
      result = New DateTime(year + 2000,
                            month,
                            day,
                            hours,
                            minutes,
                            seconds,
                            milliseconds)
    Catch ex As Exception
      Console.WriteLine(ex.ToString())
      ' Fixed fallback with Unspecified kind, so a malformed stamp yields a usable value instead
      ' of an exception.
      result = New DateTime(1990, 1, 1)
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Each character's low byte becomes two hex digits, and 16 characters give the 32 digits that
  ''' Guid parses in order as its canonical text.
  ''' </summary>
  Private Function ConstructID(ByVal guidData As String) As Guid

    Try
      Dim value As String = String.Empty

      For Each Character As Char In guidData
        value &= Hex(AscB(Character)).PadLeft(2, "0")
      Next

      ' A credential of sixteen 0x20 bytes is treated as no credential.
      If Equals(New Guid(value), New Guid("20202020-2020-2020-2020-202020202020")) Then
        Return Guid.Empty
      End If

      Return New Guid(value)
    Catch ex As Exception
      Console.WriteLine(ex.ToString())
      Return Guid.Empty
    End Try

  End Function

  ''' <summary>
  ''' Treats a TimeStamp that is not Local-kind as wall-clock time in the system time zone whose id is regionalTimeZone.
  ''' </summary>
  Public Function TimeStampToUTC(regionalTimeZone As String) As DateTime

    ' Local-kind stamps and a zone id naming the machine's own zone skip the conversion and use
    ' ToUniversalTime below. A null or unknown id makes FindSystemTimeZoneById throw, and that
    ' exception reaches the caller.
    If TimeStamp.Kind <> DateTimeKind.Local AndAlso Not String.Equals(regionalTimeZone, TimeZoneInfo.Local.Id, StringComparison.OrdinalIgnoreCase) Then
      Dim timezone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(regionalTimeZone)
      If timezone IsNot Nothing Then
        ' The kind is reset because ConvertTimeToUtc throws when a Local-kind value is paired with
        ' a non-local zone. Local-kind stamps, such as the Date.Now stamp of byte packets, skip this branch.
        Return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(TimeStamp, DateTimeKind.Unspecified), timezone)
      End If
    End If

    ' ToUniversalTime treats Unspecified as local and leaves Utc unchanged, so stamps parsed from
    ' string packets are read as machine-local time here.
    Return TimeStamp.ToUniversalTime()
  End Function

End Class
