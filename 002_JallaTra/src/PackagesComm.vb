''' <summary>
''' This is the class for Wrapping data in the package format for the Comm Driver.
''' </summary>

Friend Class PackagesComm

    Public Shared Sub CreateUploadPackage(ByVal SNum As String, ByRef pkg As String, ByVal MemLoc As Long, ByVal MemBank As Integer)

        Dim PkgChkSum As Long

        'Determine the original length of the package
        Dim PkgLen As Integer = Len(pkg)
        Dim NumBytes As Integer = PkgLen
        PkgChkSum = 0

        'check for instances of 16 (adding extra 16's)
        Dim i As Integer
        Dim c As Integer
        Dim count As Integer
        count = 0
        For i = 1 To NumBytes
            count = count + 1
            c = Utils.AscB(Mid$(pkg, count, 1))
            PkgChkSum = PkgChkSum + c
            If c = 16 Then
                pkg = Left$(pkg, count) & Chr(16) & Mid$(pkg, count + 1)
                PkgChkSum = PkgChkSum + 16
                NumBytes = NumBytes + 1
                count = count + 1
            End If
        Next i

        MakeUpdatePackage(SNum, pkg, PkgChkSum, PkgLen, MemLoc, MemBank)

    End Sub

    Private Shared Sub MakeUpdatePackage(ByVal SNum As String, ByRef Package As String, ByRef PkgChkSum As Long, ByRef PKgLen As Integer, ByVal MemLoc As Long, ByVal MemBank As Integer)

        Dim PkgHdr As String
        Dim C As Integer
        Dim Length As Integer
        Dim PkgSize As Integer
        Length = PKgLen Mod 256
        C = (PKgLen \ 256) Mod 256
        Dim LowMemLoc As Integer
        Dim HighMemLoc As Integer
        LowMemLoc = MemLoc Mod 256
        HighMemLoc = (MemLoc \ 256) Mod 256
        PkgSize = Len(Package)

        'Package Header with serial #
        PkgHdr = Chr(&H10) & Chr(&H2) & SNum & Chr(22) & ChrW(LowMemLoc) & ChrW(HighMemLoc) & ChrW(Length) & ChrW(C) & ChrW(MemBank)

        'add PKgChksum for 10, 02, serial #, 16, high and low MemLocation,  Memory Bank
        PkgChkSum = PkgChkSum + 16 + 2 + 22 + LowMemLoc + HighMemLoc + Length + C + MemBank
        PkgSize = PkgSize + 8 + 7

        For C = 1 To 7
            PkgChkSum = PkgChkSum + Utils.AscB(Mid$(SNum, C, 1))
        Next C

        'Scan for 16"s at the end of the package header
        Dim Z, y As Integer

        y = 8
        For Z = 8 To 15 Step 1
            If Utils.AscB(Mid$(PkgHdr, y, 1)) = 16 Then
                PkgHdr = Left$(PkgHdr, y) & Chr(16) & Mid$(PkgHdr, y + 1)
                PkgSize = PkgSize + 1
                PkgChkSum = PkgChkSum + 16
                y = y + 1
            End If
            y = y + 1
        Next Z

        'Package Length
        PkgSize = PkgSize + 2
        Length = PkgSize Mod 256
        C = (PkgSize \ 256) Mod 256

        'Package tail
        Dim PkgTail As String
        PkgTail = Chr(16) & Chr(3) & ChrW(Length)

        PkgChkSum = PkgChkSum + 16 + 3 + Length + C          'Add hex 10, 03, and PKg length to Pkg chksum
        If Length = 16 Then                'Length
            PkgTail = PkgTail & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        PkgTail = PkgTail & ChrW(C)
        If C = &H10 Then
            PkgTail = PkgTail & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If

        Dim Low, high As Integer
        Low = PkgChkSum Mod 256                'Checksum
        high = (PkgChkSum \ 256) Mod 256
        PkgTail = PkgTail & ChrW(Low)
        If Low = 16 Then PkgTail = PkgTail & Chr(16)
        PkgTail = PkgTail & ChrW(high)
        If high = 16 Then PkgTail = PkgTail & Chr(16)

        Package = PkgHdr & Package & PkgTail

    End Sub

    Public Shared Sub CreateDownloadPackage(ByVal SNum As String, ByRef Package As String, ByVal MemLoc As Long, ByVal NumBytes As Integer, ByVal Bank As Integer)

        Dim C As Integer
        Dim a, b As Integer
        Dim LowMemLoc As Integer
        Dim HighMemLoc As Integer
        Dim PkgChkSum As Long
        LowMemLoc = MemLoc Mod 256
        HighMemLoc = (MemLoc \ 256) Mod 256
        a = NumBytes Mod 256
        b = (NumBytes \ 256) Mod 256

        Package = Chr(&H10) & Chr(&H2) & SNum & "I" & ChrW(LowMemLoc) & ChrW(HighMemLoc) & ChrW(a) & ChrW(b) & ChrW(Bank) & Chr(&H10) & Chr(&H3)
        PkgChkSum = 91 + LowMemLoc + HighMemLoc + a + b + Bank + 16 + 3          '16, 3, Serial #, and Package information
        Dim PkgLen As Integer
        Dim i As Integer
        Dim Pos As Integer

        For C = 1 To 7
            PkgChkSum = PkgChkSum + Utils.AscB(Mid$(SNum, C, 1))
        Next C

        PkgLen = PkgLen + 10 + 7
        Pos = 11
        For i = 11 To 15
            If Utils.AscB(Mid$(Package, Pos, 1)) = 16 Then
                Package = Left$(Package, Pos) & Chr(16) & Mid$(Package, Pos + 1)
                PkgLen = PkgLen + 1
                PkgChkSum = PkgChkSum + 16
                Pos = Pos + 1
            End If
            Pos = Pos + 1
        Next i

        'determine length of package bytes from 601 to tail
        a = PkgLen Mod 256
        b = (PkgLen \ 256) Mod 256
        PkgChkSum = PkgChkSum + a + b          'Package length information
        Package = Package & ChrW(a)
        If a = &H10 Then
            Package = Package & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If

        Package = Package & ChrW(b)
        If b = &H10 Then
            Package = Package & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If

        a = PkgChkSum Mod 256
        b = (PkgChkSum \ 256) Mod 256

        Package = Package & ChrW(a)
        If a = &H10 Then
            Package = Package & Chr(16)
        End If

        Package = Package & ChrW(b)
        If b = &H10 Then
            Package = Package & Chr(16)
        End If


    End Sub


    'This function will loop the send up to 3 times
    Public Shared Function SendPackage(ByRef SendPkg As String) As Boolean

        SendPackage = False

        If Len(SendPkg) > 0 Then
            Dim i As Integer = 0
            SendPackage = False

            While (Not SendPackage) And (i < 3)
                SendPackage = Senddata(SendPkg)
                If SendPackage = True Then
                    SendPackage = CheckAck()
                End If
                If SendPackage = False Then CancelPackage()
                i = i + 1
            End While
        End If

    End Function

    Public Shared Function Senddata(ByRef package As String) As Boolean

        Dim Count, pkglen As Short
        Dim j As Integer
        pkglen = Len(package)
        Count = 0

        If SharedValues.Encryption Then
            'Prepare data for encryption, in a buffer of its own so the decrypt vector is kept
            Dim SendBuffer(pkglen - 1) As Byte
            For j = 0 To pkglen - 1
                SendBuffer(j) = Utils.AscB(Mid$(package, (j + 1), 1))
            Next
            'Encrypt data
            SharedValues.VB_Encrypt(SharedValues.encHandle, SharedValues.ThreadEncryptVector(0), SendBuffer(0), SendBuffer(0), pkglen)
            'Transmit encrypted data
            While Count < pkglen
                Commprint(CStr(SendBuffer(Count)))
                Count = Count + 1
            End While
        Else
            While Count < pkglen
                Count = Count + 1
                Commprint(Mid$(package, Count, 1))
            End While

            If SharedValues.usingnic = False Then System.Threading.Thread.Sleep(SharedValues.SendRecWaitTimer)
        End If

        Senddata = True

    End Function


    Public Shared Sub ReceivePkg()


        If SharedValues.usingnic Then
            ReDim SharedValues.RecPkg(SharedValues.Socket.ReceiveBufferSize)
            Dim i As Integer = SharedValues.Socket.Receive(SharedValues.RecPkg)
            Array.Resize(SharedValues.RecPkg, i)
        Else
            SharedValues.RecPkg = SharedValues.valvivioSerialPort.readBytes(0)
        End If


    End Sub

    'This function handles working with the different thread instances for data packages
    Public Shared Function ReceiveDataPkg(ByRef PkgData As String, ByRef chksum As Integer) As Boolean

        PkgData = Nothing

        Dim i As Integer 'iRecLoops
        Dim Pos As Integer
        Dim Flag As Short
        Flag = 0
        chksum = 0
        Dim bits As Integer
        Dim RecChars As String

        i = 1
        Do
            ReceivePkg()

            'Process data from Comm Server
            If SharedValues.RecPkg.Length <> 0 Then
                i = 1

                If SharedValues.Encryption Then
                    SharedValues.VB_Decrypt(SharedValues.encHandle, SharedValues.ThreadDecryptVector(0), SharedValues.RecPkg(0), SharedValues.RecPkg(0), SharedValues.RecPkg.Length)     'decrypt data
                End If
            Else
                'wait until the timeout period if not using nic
                If SharedValues.usingnic = False Then System.Threading.Thread.Sleep(SharedValues.SendRecWaitTimer)
            End If

            Pos = 0
            While SharedValues.RecPkg.Length > Pos
                Dim ch As String
                ch = String.Empty
                RecChars = ""
                If Pos < SharedValues.RecPkg.Length Then
                    RecChars = CStr(SharedValues.RecPkg(Pos))
                    Pos = Pos + 1
                Else
                    RecChars = Nothing
                End If

                bits = bits + 1
                PkgData = PkgData & ChrW(CInt(RecChars))
                ch = ch & ChrW(CInt(RecChars))
                chksum = chksum + CDbl(RecChars)
                'This Select statement checks for the beginning and end of a packet.
                'Once it is at the end of a packet it will exit all loops.
                Select Case Flag
                    Case 0                                      ' Look for the 16 2 at the beginning of the package.
                        If CDbl(RecChars) = 16 Then
                            Flag = 1
                        End If
                    Case 1
                        If CDbl(RecChars) = 2 Then Flag = 2 Else Flag = 0
                        bits = 2
                        chksum = 16 + 2
                        PkgData = Chr(&H10) & Chr(2)
                    Case 2
                        If CDbl(RecChars) = 16 Then
                            Flag = 3                            ' Look for the 16 at the end of the package.
                        End If
                    Case 3
                        If CDbl(RecChars) = 16 Then             ' A doubled 16 is data
                            Flag = 2
                        Else
                            Flag = 4
                        End If
                    Case 4                                      ' Low length byte
                        If CDbl(RecChars) = 16 Then
                            Flag = 5
                        Else
                            Flag = 6
                        End If
                        bits = bits - 1
                    Case 5                                      ' Doubled 16 of the low length
                        Flag = 6
                        bits = bits - 1
                    Case 6                                      ' High length byte
                        If CDbl(RecChars) = 16 Then
                            Flag = 7
                        Else
                            Flag = 8
                        End If
                        bits = bits - 1
                    Case 7                                      ' Doubled 16 of the high length
                        Flag = 8
                        bits = bits - 1
                    Case 8                                      ' Low checksum byte
                        If CDbl(RecChars) = 16 Then
                            Flag = 9
                        Else
                            Flag = 10
                        End If
                        chksum = chksum - CDbl(RecChars)
                        bits = bits - 1
                    Case 9                                      ' Doubled 16 of the low checksum
                        Flag = 10
                        chksum = chksum - CDbl(RecChars)
                        bits = bits - 1
                    Case 10                                     ' High checksum byte
                        chksum = chksum - CDbl(RecChars)
                        bits = bits - 1
                        If CDbl(RecChars) = 16 Then
                            Flag = 11
                        Else
                            ReceiveDataPkg = True
                            Exit Function
                        End If
                    Case 11                                     ' Doubled 16 of the high checksum
                        chksum = chksum - CDbl(RecChars)
                        bits = bits - 0
                        ReceiveDataPkg = True
                        Exit Function
                End Select
            End While

            Select Case i
                Case 0 To 10
                    i = i + 1
                Case Else
                    ReceiveDataPkg = True
                    Exit Function
            End Select
        Loop


    End Function

    Public Shared Sub VerifyData(ByRef PkgData As String, ByRef PkgChkSum As Integer, ByRef OpCode As Enums.OptCodes, ByRef DataErr As Boolean)

        Dim NChars As Integer
        Dim lengthHigh, checksumLow, checksumHigh, lengthLow As Integer

        DataErr = True

        If Len(PkgData) = 0 Then
            DataErr = PkgChkSum > 0
            Exit Sub
        End If

        'Verify the checksum
        NChars = Len(PkgData)
        If NChars = 0 Then Exit Sub

        checksumHigh = Utils.AscB(Mid$(PkgData, NChars, 1))
        PkgData = Left$(PkgData, NChars - 1)
        NChars = NChars - 1


        If NChars > 0 Then
            If checksumHigh = 16 Then
                If Utils.AscB(Mid$(PkgData, NChars, 1)) = 16 Then
                    PkgData = Left$(PkgData, NChars - 1)
                    NChars = NChars - 1
                Else
                    DataErr = True
                    PkgData = Nothing
                    Exit Sub
                End If
            End If

            checksumLow = Utils.AscB(Mid$(PkgData, NChars, 1))

            PkgData = Left$(PkgData, NChars - 1)
            NChars = NChars - 1
            If NChars > 0 Then
                If checksumLow = 16 Then
                    If Utils.AscB(Mid$(PkgData, NChars, 1)) = 16 Then
                        PkgData = Left$(PkgData, NChars - 1)
                        NChars = NChars - 1
                    Else
                        DataErr = True
                        PkgData = Nothing
                        Exit Sub
                    End If
                End If

                lengthHigh = Utils.AscB(Mid$(PkgData, NChars, 1))
                PkgData = Left$(PkgData, NChars - 1)
                NChars = NChars - 1
                If NChars > 0 Then
                    If lengthHigh = 16 Then
                        If Utils.AscB(Mid$(PkgData, NChars, 1)) = 16 Then
                            PkgData = Left$(PkgData, NChars - 1)
                            NChars = NChars - 1
                        Else
                            DataErr = True
                            PkgData = Nothing
                            Exit Sub
                        End If
                    End If

                    lengthLow = Utils.AscB(Mid$(PkgData, NChars, 1))
                    PkgData = Left$(PkgData, NChars - 1)
                    NChars = NChars - 1
                    If NChars > 0 Then
                        If lengthLow = 16 Then
                            If Utils.AscB(Mid$(PkgData, NChars, 1)) = 16 Then
                                PkgData = Left$(PkgData, NChars - 1)
                                NChars = NChars - 1
                            Else
                                DataErr = True
                                PkgData = Nothing
                                Exit Sub
                            End If
                        End If

                        Dim Pkglen As Integer
                        Pkglen = lengthHigh * 256 + lengthLow      'This is the package length as sent by the ECU internal data

                        If Pkglen = NChars And checksumHigh = (PkgChkSum \ 256) Mod 256 And checksumLow = PkgChkSum Mod 256 Then
                            DataErr = False
                            Dim l As Integer

                            'verify the data
                            NChars = Len(PkgData)
                            l = 0
                            While l < NChars
                                l = l + 1
                                If Utils.AscB(Mid$(PkgData, l, 1)) = 16 Then
                                    If Utils.AscB(Mid$(PkgData, l + 1, 1)) = 16 Then
                                        NChars = NChars - 1
                                        PkgData = Left$(PkgData, l) & Mid$(PkgData, l + 2)
                                    End If
                                End If
                            End While

                            'remove 10, 02, and 10, 03 from package
                            NChars = Len(PkgData)
                            If NChars <= 4 Then
                                PkgData = Nothing
                                DataErr = True
                                Exit Sub
                            End If
                            PkgData = Mid$(PkgData, 3, NChars - 4)
                            NChars = Len(PkgData)

                            If OpCode <> 0 Then
                                If OpCode = Enums.OptCodes.UPLOAD_FROM_ACU Then
                                    If PkgData = Chr(6) & Chr(78) Then
                                        DataErr = DataErr Or &H2
                                        PkgData = vbNullString
                                        Exit Sub
                                    End If
                                ElseIf Utils.AscB(Left$(PkgData, 1)) = OpCode Then
                                    PkgData = Mid$(PkgData, 2)
                                    DataErr = False
                                    Exit Sub
                                Else
                                    DataErr = DataErr Or &H2
                                    PkgData = vbNullString
                                    Exit Sub
                                End If
                            End If
                        Else
                            DataErr = True
                            PkgData = Nothing
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Public Shared Sub CancelPackage()

        'sends 10 18 three times to end
        Dim PkgData As String = Chr(&H10) & Chr(&H18)
        PkgData = PkgData & PkgData & PkgData
        Senddata(PkgData)

    End Sub

    Public Shared Function CheckAck() As Boolean

        Dim Num As Integer
        Dim i As Integer
        Dim NAK As String = ""
        Dim ACK As String = ""
        Dim Buf As String

        Buf = Nothing

        Dim tempArray() As Byte = Nothing

        For i = 1 To 11

            ReceivePkg()

            If SharedValues.RecPkg.Length > 0 Then

                If SharedValues.Encryption Then

                    SharedValues.VB_Decrypt(SharedValues.encHandle, SharedValues.ThreadDecryptVector(0), SharedValues.RecPkg(0), SharedValues.RecPkg(0), SharedValues.RecPkg.Length)     'decrypt data
                End If

                Dim Pos As Integer
                Pos = If(tempArray Is Nothing, 0, tempArray.Length)
                Array.Resize(tempArray, Pos + SharedValues.RecPkg.Length)
                Array.Copy(SharedValues.RecPkg, 0, tempArray, Pos, SharedValues.RecPkg.Length)

            End If

            If tempArray Is Nothing OrElse tempArray.Length < 10 Then
                If SharedValues.usingnic = False Then System.Threading.Thread.Sleep(SharedValues.SendRecWaitTimer)
            Else
                Exit For
            End If

        Next

        If tempArray Is Nothing Then
            Return False
        Else
            While tempArray.Length > Num
                Dim ch As String
                If Num < tempArray.Length Then
                    ch = CStr(tempArray(Num))
                    Num = Num + 1
                Else
                    Exit While
                End If
                Buf = Buf & ChrW(CInt(ch))
            End While
            Num = InStr(Buf, NAK) Or InStr(Buf, ACK)
            If Num Then
                Buf = Mid(Buf, Num)
            Else
                If Len(Buf) > 10 Then
                    Buf = Right(Buf, 9) ' even if part of next
                End If
            End If
        End If

        If Len(Buf) = 0 Then
            Return False
        Else
            Select Case Utils.AscB(Mid(Buf, 4, 1))
                Case 78
                    Return False    'NAK
                Case 89
                    Return True     'ACK
                Case Else
                    Return False
            End Select
        End If

    End Function

    Public Shared Sub SendACK(ByVal SNum As String, ByVal Alarms As Boolean)
        Dim pkg As String
        If Alarms Then
            pkg = GsAssembleDataPackage(Enums.OptCodes.ALARM_ACK, SNum, String.Empty)
        Else
            pkg = GsAssembleDataPackage(Enums.OptCodes.TRANS_ACK, SNum, String.Empty)
        End If
        Senddata(pkg)
    End Sub

    Public Shared Sub MakeGroupPackage(ByRef SNum As String, ByRef Package As String, ByRef PKgLen As Integer, ByRef ChkSum As Long, ByVal MemLoc As Long)

        Dim PkgHdr As String
        Dim count As Integer

        Dim LowMemLoc As Integer
        Dim HighMemLoc As Integer
        LowMemLoc = MemLoc Mod 256
        HighMemLoc = (MemLoc \ 256) Mod 256

        Dim Low, high As Integer

        Low = PKgLen Mod 256
        high = (PKgLen \ 256) Mod 256

        'Package Header with serial #
        PkgHdr = Chr(&H10) & Chr(&H2) & SNum & Chr(22) & ChrW(LowMemLoc) & ChrW(HighMemLoc) & ChrW(Low) & ChrW(high) & Chr(&H3)

        'add Pkgchksum for 10, 02, serial #, Memory Location, and 16
        ChkSum = ChkSum + 16 + 2 + 22 + LowMemLoc + HighMemLoc + Low + high + 3

        For count = 1 To 7
            ChkSum = ChkSum + Utils.AscB(Mid$(SNum, count, 1))
        Next count

        PKgLen = PKgLen + 10 + 7

        'Scan for 16"s at the end of the package header
        Dim i, x As Integer

        x = 11
        For i = 11 To 15 Step 1
            If Utils.AscB(Mid$(PkgHdr, x, 1)) = 16 Then
                PkgHdr = Left$(PkgHdr, x) & Chr(16) & Mid$(PkgHdr, x + 1)
                PKgLen = PKgLen + 1
                ChkSum = ChkSum + 16
                x = x + 1
            End If
            x = x + 1
        Next i

        'Package Length
        Low = PKgLen Mod 256
        high = (PKgLen \ 256) Mod 256

        'Package tail
        ChkSum = ChkSum + 16 + 3 + Low + high                                     'Add Pkglength and Pkgheader to Pkgchksum+
        Dim PkgTail As String
        PkgTail = String.Empty
        PkgTail = Chr(&H10) & Chr(&H3) & ChrW(Low)

        If Low = &H10 Then
            PkgTail = PkgTail & Chr(16)
            ChkSum = ChkSum + 16
        End If
        PkgTail = PkgTail & ChrW(high)
        If high = &H10 Then
            PkgTail = PkgTail & Chr(16)
            ChkSum = ChkSum + 16
        End If

        Low = ChkSum Mod 256                               'Checksum
        high = (ChkSum \ 256) Mod 256
        PkgTail = PkgTail & ChrW(Low)
        If Low = &H10 Then PkgTail = PkgTail & Chr(16)
        PkgTail = PkgTail & ChrW(high)
        If high = &H10 Then PkgTail = PkgTail & Chr(16)

        Package = PkgHdr & Package & PkgTail

    End Sub

    Public Shared Sub CreatePackage(ByVal requestedaction As Integer, ByRef memlocation As String, ByRef MemBank As Long, ByRef memamount As Long, ByRef Answer As String, ByRef rpackage As String, ByRef Panel_ID As Guid, ByVal Site_ID As Guid)
        Dim spquery As String
        Dim newitemrow As Guid

        If requestedaction = Enums.PackageType.SETPANEL_UPLOADALLCARDS Or requestedaction = Enums.PackageType.SETPANEL_UPLOADCHANGEDCARDS Then
            If Not String.IsNullOrWhiteSpace(Answer) Then
                Answer = "WAIT"
            Else
                Answer = "NULL"
            End If
        Else
            Select Case requestedaction
                Case 0 To 7, 53, 65
                    Answer = "-P"
                Case Else
                    Answer = "+P"
            End Select
        End If

        If rpackage = Nothing Then
            rpackage = Nothing
        Else
            rpackage = rpackage.ToString
        End If

        spquery = "EXEC [InsertServerPackage] @ID = @NewID, @Site_ID = @Site_ID, @Panel_ID = @Panel_ID, @Package = @Package, " &
                  "@RequestedAction = @Action, @MemoryLocation = @Location, @MemoryBank = @Bank, @Answer = @Answer, @MemoryAmount = @Amount;"

        'Don't insert this requested action if it is currently residing in the ServerPackage table (This prevents data flooding)
        If requestedaction = 49 Then
            spquery = String.Format("IF (SELECT COUNT(*) FROM ServerPackage WHERE Panel_ID = @Panel_ID AND MemoryLocation = @Location ) < 2 BEGIN {0} END ", spquery, memlocation)
        End If

        Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection
            Using comm = DAL.Common.GetNewCommand(spquery, conn)
                newitemrow = Guid.NewGuid

                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@NewID", DAL.DbDataType.UniqueIdentifier, 16, newitemrow))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Package", CType(16, DAL.DbDataType), 4000, If(rpackage <> Nothing, rpackage, DBNull.Value)))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Action", DAL.DbDataType.Int, 4, requestedaction))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DAL.DbDataType.NVarChar, 40, memlocation))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Bank", DAL.DbDataType.Int, 4, MemBank))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Amount", DAL.DbDataType.Int, 4, memamount))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Answer", CType(16, DAL.DbDataType), 500, If(Answer <> Nothing, Answer, DBNull.Value)))
                conn.Open()
                comm.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using

    End Sub


    Private Shared Sub Commprint(ByVal pswhat As String)

        Dim Data As Byte() = New Byte(0) {}

        If SharedValues.Encryption Then
            Data(0) = CByte(pswhat)
        Else
            Data(0) = Utils.AscB(pswhat)
        End If

        If SharedValues.usingnic Then
            SharedValues.Socket.Send(Data)
        Else
            SharedValues.valvivioSerialPort.writeBytes(Data)
        End If

    End Sub

    Public Shared Function GsAssembleDataPackage(ByVal piOpCode As Enums.OptCodes, ByVal psSNum As String, ByVal psPWord As String) As String

        'Build a data package from the input data and create a data package
        'compatible with a Gold Series ECU.

        'Useage:  psDataPack = gsAssembleDataPackage(OpCode, SNum)
        'Typical OpCode values are found in the Enums.OptCodes

        Dim liChkSum As Integer
        Dim iCounter, iCharLoops As Short
        Dim lsSNum As String
        lsSNum = psSNum

        '	Add in the header:  DLE, STX, serial number, and opcode

        Dim lsPwChar, liPwPos, liCharCnt As Short
        liCharCnt = 12
        liChkSum = 16 + 2 + piOpCode + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
        For iCounter = 1 To 7
            liChkSum = liChkSum + Utils.AscB(Mid$(lsSNum, iCounter, 1))
        Next iCounter

        '	Add in the password an RUB entry for opcodes that require a password

        If piOpCode = Enums.OptCodes.GO_ONLINE OrElse piOpCode = Enums.OptCodes.GO_ONLINEKEPP OrElse piOpCode = Enums.OptCodes.DGA_GO_ONLINE OrElse piOpCode = Enums.OptCodes.Go_ONLINE_LOW Then
            psPWord = Utils.PadN(RTrim(psPWord) + Chr(&HD), 7)     'Pad on the ending RUB
            'make sure that any imbedded 10h values are doubled when
            'added to the data package. Also build the checksum value
            liPwPos = 0
            iCharLoops = Len(psPWord)
            For iCounter = 1 To iCharLoops
                liPwPos = liPwPos + 1
                liCharCnt = liCharCnt + 1
                lsPwChar = Utils.AscB(Mid$(psPWord, liPwPos, 1))                 ' get next PW character
                liChkSum = liChkSum + lsPwChar
                If lsPwChar = &H10 Then                      ' imbedded 10h found - double it
                    psPWord = Left$(psPWord, liPwPos) & ChrW(&H10) & Mid$(psPWord, liPwPos + 1)
                    liChkSum = liChkSum + &H10
                    liPwPos = liPwPos + 1                          ' increment to next char
                    liCharCnt = liCharCnt + 1
                End If
            Next iCounter
        Else
            psPWord = vbNullString
        End If

        'Now add in the package tail (DLE, xxxCHRW lows, DLE, ETX, DLE, CHRW
        'of package length, DLE, ChrW(checksum), LF). Note that xxx-- in the
        'CommDriver there are no trailing characters to be added to a data package
        'Xxx--  the VT220 used custom fill characters to pad the end of the data
        'Xxx--  stream to get the correct number of bytes for the VT220.

        'Add the length of the Pw (if any) to the RUB chrW(to the Checksum
        'Note that all 10 bytes of the tail get transmitted when sending
        'data to an ECU even though only the 10, the length, and the
        'checksum bytes are included in the tail checksum.

        Dim liLowChkSum, liHighChkSum As Short
        Dim lsDLChrW As String
        liLowChkSum = liCharCnt Mod 256                       ' low byte of the data package length
        liHighChkSum = (liCharCnt \ 256) Mod 256              ' high byte of the data package length
        liChkSum = liChkSum + liLowChkSum + liHighChkSum

        'DLChrW() will contain all of the data between the DLE at the end of
        'the data and the beginning of the tail. This includes: the lengths,
        'and the checksum. This can be expanded to include all data between
        'these two locations in future if required.

        '	Start with low length and look for DLE before additing in these bytes to
        '	DLChrW().

        lsDLChrW = ChrW(liLowChkSum)
        If liLowChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Add in the high length to DLChrW()

        lsDLChrW = lsDLChrW & ChrW(liHighChkSum)
        If liHighChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Calculate the checksums for this data

        Dim liLoChkSum, liHiChkSum As Short
        liLoChkSum = liChkSum Mod 256
        liHiChkSum = (liChkSum \ 256) Mod 256

        '	Add in the checksums, but look for and expand any DLE"s that are
        '	found within the checksum itself.

        lsDLChrW = lsDLChrW & ChrW(liLoChkSum)
        If liLoChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)
        lsDLChrW = lsDLChrW & ChrW(liHiChkSum)
        If liHiChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)


        'an assembled data package example:  DLE, STX, $30db15<*,
        'DLE, "O"(4f), DLE,*, DLE, "00000" CR, LF (at end),
        'DLE, ETX, DLE, 0d, 09, DLE, 13h, DLE, 19h.
        'The first 15 bytes make up the data, and are used to calculate the
        'checksum as follows: DLE + STX + <*0db1530 + OpCode (p value) +
        'DLE + <* + DLE + "00000" CR + DLE + ETX + DLE + 0d DLE + 09
        'for this example: ($10 + $02 + $30 + $db + $15 + $3c + $2a +
        '$10 + $4f + $10 + $2a + $10 + 00+ 00+ 00+....=$1213 expressed
        ' as a 2 byte nibble value.

        '	Now put it all together and ship it out.

        GsAssembleDataPackage = Chr(&H10) & Chr(&H2) & lsSNum & ChrW(piOpCode) & psPWord & Chr(&H10) & Chr(&H3) & lsDLChrW

    End Function

    Public Shared Function gsAssembleDataPackageToggleLD(ByVal piOpCode As Enums.OptCodes, ByVal psSiteNum As String, ByRef LockDownState As Boolean) As String

        'Build a data package from the input data to toggle LD's to ON and OFF

        Dim Lock As Long = &H80  'LockDown is done by sending OpCode 128 (80 hex, the Hex will be automatically done by chrw opcode)
        Dim Unlock As Long = &H7F ' 127

        Dim lsSNum As String
        lsSNum = psSiteNum

        '	Add in the header:  DLE, STX, serial number, and opcode

        Dim liCharCnt As Short
        liCharCnt = 13
        Dim LSPW As String
        Dim liChkSum, iCounter As Integer

        If LockDownState = True Then
            liChkSum = 16 + 2 + piOpCode + Lock + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
        Else
            liChkSum = 16 + 2 + piOpCode + Unlock + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
        End If

        For iCounter = 1 To 7
            liChkSum = liChkSum + Utils.AscB(Mid$(lsSNum, iCounter, 1))
        Next iCounter
        LSPW = Nothing

        'Now add in the package tail (DLE, xxxCHRW lows, DLE, ETX, DLE, CHRW
        'of package length, DLE, ChrW(checksum), LF). Note that xxx-- in the
        'CommDriver there are no trailing characters to be added to a data package
        'Xxx--  the VT220 used custom fill characters to pad the end of the data
        'Xxx--  stream to get the correct number of bytes for the VT220.

        'Add the length of the Pw (if any) to the RUB chrW(to the Checksum
        'Note that all 10 bytes of the tail get transmitted when sending
        'data to an ECU even though only the 10, the length, and the
        'checksum bytes are included in the tail checksum.

        Dim liLowChkSum, liHighChkSum As Integer
        Dim lsDLChrW As String
        liLowChkSum = liCharCnt Mod 256 ' low byte of the data package length
        liHighChkSum = (liCharCnt \ 256) Mod 256 ' high byte of the data package length
        liChkSum = liChkSum + liLowChkSum + liHighChkSum

        'DLChrW() will contain all of the data between the DLE at the end of
        'the data and the beginning of the tail. This includes: the lengths,
        'and the checksum. This can be expanded to include all data between
        'these two locations in future if required.

        '	Start with low length and look for DLE before additing in these bytes to
        '	DLChrW().

        lsDLChrW = ChrW(liLowChkSum)
        If liLowChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Add in the high length to DLChrW()

        lsDLChrW = lsDLChrW & ChrW(liHighChkSum)
        If liHighChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Calculate the checksums for this data

        Dim liLoChkSum, liHiChkSum As Integer
        liLoChkSum = liChkSum Mod 256
        liHiChkSum = (liChkSum \ 256) Mod 256

        '	Add in the checksums, but look for and expand any DLE"s that are
        '	found within the checksum itself.

        lsDLChrW = lsDLChrW & ChrW(liLoChkSum)
        If liLoChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)
        lsDLChrW = lsDLChrW & ChrW(liHiChkSum)
        If liHiChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)


        'an assembled data package example:  DLE, STX, $30db15<*,
        'DLE, "O"(4f), DLE,*, DLE, "00000" CR, LF (at end),
        'DLE, ETX, DLE, 0d, 09, DLE, 13h, DLE, 19h.
        'The first 15 bytes make up the data, and are used to calculate the
        'checksum as follows: DLE + STX + <*0db1530 + OpCode (p value) +
        'DLE + <* + DLE + "00000" CR + DLE + ETX + DLE + 0d DLE + 09
        'for this example: ($10 + $02 + $30 + $db + $15 + $3c + $2a +
        '$10 + $4f + $10 + $2a + $10 + 00+ 00+ 00+....=$1213 expressed
        ' as a 2 byte nibble value.

        '	Now put it all together and ship it out.

        If LockDownState = True Then


            gsAssembleDataPackageToggleLD = Chr(&H10) & Chr(&H2) & lsSNum & ChrW(piOpCode) & ChrW(Lock) & LSPW & Chr(&H10) & Chr(&H3) & lsDLChrW
        Else
            gsAssembleDataPackageToggleLD = Chr(&H10) & Chr(&H2) & lsSNum & ChrW(piOpCode) & ChrW(Unlock) & LSPW & Chr(&H10) & Chr(&H3) & lsDLChrW
        End If
    End Function

    Public Shared Function gsAssembleDataPackageSyncClock(ByVal piOpCode As Enums.OptCodes, ByVal psSiteNum As String, ByVal SyncDateTime As String) As String

        'Build a data package from the input data to synchronize the clock

        Dim lsSNum As String
        lsSNum = psSiteNum

        '	Add in the header:  DLE, STX, serial number, and opcode

        Dim liCharCnt As Short
        liCharCnt = 22
        Dim LSPD As String
        Dim liChkSum, iCounter As Integer

        liChkSum = 16 + 2 + piOpCode + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package

        For iCounter = 1 To 7
            liChkSum = liChkSum + Utils.AscB(Mid$(lsSNum, iCounter, 1))
        Next iCounter

        'Double any 16's in the 10 date and time bytes
        Dim SDT1 As String
        Dim Count As Integer
        SDT1 = ""
        For Count = 1 To 10
            If (Asc(Mid$(SyncDateTime, Count, 1)) = 16) Then              'Check for 10
                liCharCnt = liCharCnt + 1                    'Add 1 for each 10 in package
                SDT1 = SDT1 & Mid$(SyncDateTime, Count, 1) & Chr(16)
                liChkSum = liChkSum + Utils.AscB(Mid$(SyncDateTime, Count, 1)) + 16
            Else
                SDT1 = SDT1 & Mid$(SyncDateTime, Count, 1)
                liChkSum = liChkSum + Utils.AscB(Mid$(SyncDateTime, Count, 1))
            End If

        Next
        SyncDateTime = SDT1


        'now add sync time
        LSPD = Nothing

        'Now add in the package tail (DLE, xxxCHRW lows, DLE, ETX, DLE, CHRW
        'of package length, DLE, ChrW(checksum), LF). Note that xxx-- in the
        'CommDriver there are no trailing characters to be added to a data package
        'Xxx--  the VT220 used custom fill characters to pad the end of the data
        'Xxx--  stream to get the correct number of bytes for the VT220.

        'Add the length of the Pw (if any) to the RUB chrW(to the Checksum
        'Note that all 10 bytes of the tail get transmitted when sending
        'data to an ECU even though only the 10, the length, and the
        'checksum bytes are included in the tail checksum.

        Dim liLowChkSum, liHighChkSum As Integer
        Dim lsDLChrW As String
        liLowChkSum = liCharCnt Mod 256 ' low byte of the data package length
        liHighChkSum = (liCharCnt \ 256) Mod 256 ' high byte of the data package length
        liChkSum = liChkSum + liLowChkSum + liHighChkSum

        'DLChrW() will contain all of the data between the DLE at the end of
        'the data and the beginning of the tail. This includes: the lengths,
        'and the checksum. This can be expanded to include all data between
        'these two locations in future if required.

        '	Start with low length and look for DLE before additing in these bytes to
        '	DLChrW().

        lsDLChrW = ChrW(liLowChkSum)
        If liLowChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Add in the high length to DLChrW()

        lsDLChrW = lsDLChrW & ChrW(liHighChkSum)
        If liHighChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Calculate the checksums for this data

        Dim liLoChkSum, liHiChkSum As Integer
        liLoChkSum = liChkSum Mod 256
        liHiChkSum = (liChkSum \ 256) Mod 256

        '	Add in the checksums, but look for and expand any DLE"s that are
        '	found within the checksum itself.

        lsDLChrW = lsDLChrW & ChrW(liLoChkSum)
        If liLoChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)
        lsDLChrW = lsDLChrW & ChrW(liHiChkSum)
        If liHiChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)


        'an assembled data package example:  DLE, STX, $30db15<*,
        'DLE, "O"(4f), DLE,*, DLE, "00000" CR, LF (at end),
        'DLE, ETX, DLE, 0d, 09, DLE, 13h, DLE, 19h.
        'The first 15 bytes make up the data, and are used to calculate the
        'checksum as follows: DLE + STX + <*0db1530 + OpCode (p value) +
        'DLE + <* + DLE + "00000" CR + DLE + ETX + DLE + 0d DLE + 09
        'for this example: ($10 + $02 + $30 + $db + $15 + $3c + $2a +
        '$10 + $4f + $10 + $2a + $10 + 00+ 00+ 00+....=$1213 expressed
        ' as a 2 byte nibble value.

        '	Now put it all together and ship it out.



        gsAssembleDataPackageSyncClock = Chr(&H10) & Chr(&H2) & lsSNum & ChrW(piOpCode) & SyncDateTime & LSPD & Chr(&H10) & Chr(&H3) & lsDLChrW



    End Function

    Public Shared Function gsAssembleDataPackageElvFloorControl(ByVal piOpCode As Integer, ByVal psECUSerialNum As String, ByVal FloorNumber As Long, ByVal FloorSecured As Boolean) As String

        ' This sub builds a floor control data package.
        '	Useage:	Serial Number, Floor Number, Boolean for secured or unsecured (T = Secure, F = Unsecured)

        Dim lsDLChrW As String
        Dim liChkSum, iCounter As Integer
        Dim liLowChkSum, liHighChkSum As Integer
        Dim lsSNum As String
        Dim Sixteen As Long
        lsSNum = psECUSerialNum

        '	Add in the header:  DLE, STX, serial number, and opcode
        Dim liCharCnt As Short
        liCharCnt = 14
        If FloorNumber = 16 Then
            Sixteen = &H10
            liCharCnt = 15

            If FloorSecured = True Then
                liChkSum = 16 + 2 + piOpCode + Sixteen + Sixteen + 0 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
            Else
                liChkSum = 16 + 2 + piOpCode + Sixteen + Sixteen + 128 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package

            End If


        Else

            If FloorSecured = True Then
                liChkSum = 16 + 2 + piOpCode + FloorNumber + 0 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
            Else
                liChkSum = 16 + 2 + piOpCode + FloorNumber + 128 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
            End If

        End If
        For iCounter = 1 To 7
            liChkSum = liChkSum + Utils.AscB(Mid$(lsSNum, iCounter, 1))
        Next iCounter


        'Now add in the package tail (DLE, xxxCHRW lows, DLE, ETX, DLE, CHRW
        'of package length, DLE, ChrW(checksum), LF). Note that xxx-- in the
        'CommDriver there are no trailing characters to be added to a data package
        'Xxx--  the VT220 used custom fill characters to pad the end of the data
        'Xxx--  stream to get the correct number of bytes for the VT220.

        'Add the length of the Pw (if any) to the RUB chrW(to the Checksum
        'Note that all 10 bytes of the tail get transmitted when sending
        'data to an ECU even though only the 10, the length, and the
        'checksum bytes are included in the tail checksum.


        Dim laDL As String
        liLowChkSum = liCharCnt Mod 256                       ' low byte of the data package length
        liHighChkSum = (liCharCnt \ 256) Mod 256              ' high byte of the data package length
        liChkSum = liChkSum + liLowChkSum + liHighChkSum
        lsDLChrW = ChrW(liLowChkSum)


        'DLChrW() will contain all of the data between the DLE at the end of
        'the data and the beginning of the tail. This includes: the lengths,
        'and the checksum. This can be expanded to include all data between
        'these two locations in future if required.

        '	Start with low length and look for DLE before additing in these bytes to
        '	DLChrW().

        laDL = Nothing

        If liLowChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Add in the high length to DLChrW()

        lsDLChrW = lsDLChrW & ChrW(liHighChkSum)
        If liHighChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Calculate the checksums for this data

        Dim liLoChkSum, liHiChkSum As Integer
        liLoChkSum = liChkSum Mod 256
        liHiChkSum = (liChkSum \ 256) Mod 256

        '	Add in the checksums, but look for and expand any DLE"s that are
        '	found within the checksum itself.

        lsDLChrW = lsDLChrW & ChrW(liLoChkSum)
        If liLoChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)
        lsDLChrW = lsDLChrW & ChrW(liHiChkSum)
        If liHiChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)


        'an assembled data package example:  DLE, STX, $30db15<*,
        'DLE, "O"(4f), DLE,*, DLE, "00000" CR, LF (at end),
        'DLE, ETX, DLE, 0d, 09, DLE, 13h, DLE, 19h.
        'The first 15 bytes make up the data, and are used to calculate the
        'checksum as follows: DLE + STX + <*0db1530 + OpCode (p value) +
        'DLE + <* + DLE + "00000" CR + DLE + ETX + DLE + 0d DLE + 09
        'for this example: ($10 + $02 + $30 + $db + $15 + $3c + $2a +
        '$10 + $4f + $10 + $2a + $10 + 00+ 00+ 00+....=$1213 expressed
        ' as a 2 byte nibble value.

        '	Now put it all together and ship it out.

        If FloorNumber = 16 Then
            Sixteen = &H10

            If FloorSecured = True Then
                gsAssembleDataPackageElvFloorControl = Chr(16) + Chr(2) + lsSNum + ChrW(piOpCode) & ChrW(Sixteen) & ChrW(Sixteen) & Chr(0) & laDL & Chr(16) & Chr(3) & lsDLChrW
            Else
                gsAssembleDataPackageElvFloorControl = Chr(16) + Chr(2) + lsSNum + ChrW(piOpCode) & ChrW(Sixteen) & ChrW(Sixteen) & ChrW(128) & laDL & Chr(16) & Chr(3) & lsDLChrW
            End If


        Else

            If FloorSecured = True Then
                gsAssembleDataPackageElvFloorControl = Chr(16) + Chr(2) + lsSNum + ChrW(piOpCode) & ChrW(FloorNumber) & Chr(0) & laDL & Chr(16) & Chr(3) & lsDLChrW
            Else
                gsAssembleDataPackageElvFloorControl = Chr(16) + Chr(2) + lsSNum + ChrW(piOpCode) & ChrW(FloorNumber) & ChrW(128) & laDL & Chr(16) & Chr(3) & lsDLChrW
            End If

        End If

    End Function

    Public Shared Function gsAssembleDataPackageToggleTZ(ByVal piOpCode As Integer, ByVal psSiteNum As String, ByVal TimeZoneNum As Long, ByVal TimeZoneState As Boolean) As String

        'Random Time Zone on - From OpCode E1 (225)           1 bytes
        'Random Time Zone off - From OpCode FF (255)          1 bytes
        'Interval On - From OpCode E1 (225)           1 bytes
        'Interval Off - From OpCode FF (255)          1 bytes

        'All 4 above have extended data between the first 1 bytes and last 3
        'bytes so the counting can get complicated.

        Dim on1 As Long = 1
        Dim off1 As Long = 255
        Dim Sixteen As Long

        '	Add in the header:  DLE, STX, serial number, and opcode
        Dim lsSNum As String
        Dim liCharCnt As Short
        Dim lsDLChrW As String
        Dim liChkSum, liLoChkSum, liHiChkSum, iCounter, liLowChkSum, liHighChkSum As Integer
        lsSNum = psSiteNum
        liCharCnt = 14
        If TimeZoneNum = 16 Then
            Sixteen = &H10
            liCharCnt = 15

            If TimeZoneState = True Then
                liChkSum = 16 + 2 + piOpCode + Sixteen + Sixteen + on1 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
            Else
                liChkSum = 16 + 2 + piOpCode + Sixteen + Sixteen + off1 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package

            End If


        Else
            If TimeZoneState = True Then
                liChkSum = 16 + 2 + piOpCode + TimeZoneNum + on1 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
            Else
                liChkSum = 16 + 2 + piOpCode + TimeZoneNum + off1 + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
            End If

        End If

        For iCounter = 1 To 7
            liChkSum = liChkSum + Utils.AscB(Mid$(lsSNum, iCounter, 1))
        Next iCounter

        'Now add in the package tail (DLE, xxxCHRW lows, DLE, ETX, DLE, CHRW
        'of package length, DLE, ChrW(checksum), LF). Note that xxx-- in the
        'CommDriver there are no trailing characters to be added to a data package
        'Xxx--  the VT220 used custom fill characters to pad the end of the data
        'Xxx--  stream to get the correct number of bytes for the VT220.

        'Add the length of the Pw (if any) to the RUB chrW(to the Checksum
        'Note that all 10 bytes of the tail get transmitted when sending
        'data to an ECU even though only the 10, the length, and the
        'checksum bytes are included in the tail checksum.
        Dim laDL As String
        liLowChkSum = liCharCnt Mod 256                       ' low byte of the data package length
        liHighChkSum = (liCharCnt \ 256) Mod 256              ' high byte of the data package length
        liChkSum = liChkSum + liLowChkSum + liHighChkSum
        lsDLChrW = ChrW(liLowChkSum)

        'DLChrW() will contain all of the data between the DLE at the end of
        'the data and the beginning of the tail. This includes: the lengths,
        'and the checksum. This can be expanded to include all data between
        'these two locations in future if required.

        '	Start with low length and look for DLE before additing in these bytes to
        '	DLChrW().

        laDL = Nothing

        If liLowChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Add in the high length to DLChrW()

        lsDLChrW = lsDLChrW & ChrW(liHighChkSum)
        If liHighChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Calculate the checksums for this data
        liLoChkSum = liChkSum Mod 256
        liHiChkSum = (liChkSum \ 256) Mod 256

        '	Add in the checksums, but look for and expand any DLE"s that are
        '	found within the checksum itself.

        lsDLChrW = lsDLChrW & ChrW(liLoChkSum)
        If liLoChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)
        lsDLChrW = lsDLChrW & ChrW(liHiChkSum)
        If liHiChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)


        'an assembled data package example:  DLE, STX, $30db15<*,
        'DLE, "O"(4f), DLE,*, DLE, "00000" CR, LF (at end),
        'DLE, ETX, DLE, 0d, 09, DLE, 13h, DLE, 19h.
        'The first 15 bytes make up the data, and are used to calculate the
        'checksum as follows: DLE + STX + <*0db1530 + OpCode (p value) +
        'DLE + <* + DLE + "00000" CR + DLE + ETX + DLE + 0d DLE + 09
        'for this example: ($10 + $02 + $30 + $db + $15 + $3c + $2a +
        '$10 + $4f + $10 + $2a + $10 + 00+ 00+ 00+....=$1213 expressed
        ' as a 2 byte nibble value.

        '	Now put it all together and ship it out.

        If TimeZoneNum = 16 Then
            Sixteen = &H10

            If TimeZoneState = True Then
                gsAssembleDataPackageToggleTZ = Chr(16) + Chr(2) + psSiteNum + ChrW(piOpCode) & ChrW(Sixteen) & ChrW(Sixteen) & ChrW(on1) & laDL & Chr(16) & Chr(3) & lsDLChrW
            Else
                gsAssembleDataPackageToggleTZ = Chr(16) + Chr(2) + psSiteNum + ChrW(piOpCode) & ChrW(Sixteen) & ChrW(Sixteen) & ChrW(off1) & laDL & Chr(16) & Chr(3) & lsDLChrW
            End If


        Else

            If TimeZoneState = True Then
                gsAssembleDataPackageToggleTZ = Chr(16) + Chr(2) + psSiteNum + ChrW(piOpCode) & ChrW(TimeZoneNum) & ChrW(on1) & laDL & Chr(16) & Chr(3) & lsDLChrW
            Else
                gsAssembleDataPackageToggleTZ = Chr(16) + Chr(2) + psSiteNum + ChrW(piOpCode) & ChrW(TimeZoneNum) & ChrW(off1) & laDL & Chr(16) & Chr(3) & lsDLChrW
            End If

        End If

    End Function

    Public Shared Function gsAssembleDataPackageIOCB(ByVal piOpCode As Integer, ByVal psSiteNum As String, ByVal IOCBOutput As Long) As String

        'Toggling Outputs - From OpCode E1 (225)

        Dim liCharCnt As Short

        Dim piChkSum As Long
        Dim lsSNum As String
        Dim Sixteen As Long
        lsSNum = psSiteNum

        '	Add in the header:  DLE, STX, serial number, and opcode

        liCharCnt = 13
        If IOCBOutput = 16 Then
            Sixteen = &H10
            liCharCnt = 14
            piChkSum = 16 + 2 + piOpCode + Sixteen + Sixteen + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
        Else
            piChkSum = 16 + 2 + piOpCode + IOCBOutput + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package
        End If
        Dim iCounter As Integer
        For iCounter = 1 To 7
            piChkSum = piChkSum + Utils.AscB(Mid$(lsSNum, iCounter, 1))
        Next iCounter


        'Now add in the package tail (DLE, xxxCHRW lows, DLE, ETX, DLE, CHRW
        'of package length, DLE, ChrW(checksum), LF). Note that xxx-- in the
        'CommDriver there are no trailing characters to be added to a data package
        'Xxx--  the VT220 used custom fill characters to pad the end of the data
        'Xxx--  stream to get the correct number of bytes for the VT220.

        'Add the length of the Pw (if any) to the RUB chrW(to the Checksum
        'Note that all 10 bytes of the tail get transmitted when sending
        'data to an ECU even though only the 10, the length, and the
        'checksum bytes are included in the tail checksum.

        Dim piLowChkSum, piHighChkSum As Integer
        Dim DL As String
        Dim piDLChrW As String
        piLowChkSum = liCharCnt Mod 256                       ' low byte of the data package length
        piHighChkSum = (liCharCnt \ 256) Mod 256              ' high byte of the data package length
        piChkSum = piChkSum + piLowChkSum + piHighChkSum

        'DLChrW() will contain all of the data between the DLE at the end of
        'the data and the beginning of the tail. This includes: the lengths,
        'and the checksum. This can be expanded to include all data between
        'these two locations in future if required.

        '	Start with low length and look for DLE before additing in these bytes to
        '	DLChrW().

        DL = Nothing

        piDLChrW = ChrW(piLowChkSum)
        If piLowChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            piDLChrW = piDLChrW & Chr(&H10)
            piChkSum = piChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Add in the high length to DLChrW()

        piDLChrW = piDLChrW & ChrW(piHighChkSum)
        If piHighChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            piDLChrW = piDLChrW & Chr(&H10)
            piChkSum = piChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Calculate the checksums for this data

        Dim piLoChkSum, piHiChkSum As Integer
        piLoChkSum = piChkSum Mod 256
        piHiChkSum = (piChkSum \ 256) Mod 256

        '	Add in the checksums, but look for and expand any DLE"s that are
        '	found within the checksum itself.

        piDLChrW = piDLChrW & ChrW(piLoChkSum)
        If piLoChkSum = &H10 Then piDLChrW = piDLChrW & Chr(&H10)
        piDLChrW = piDLChrW & ChrW(piHiChkSum)
        If piHiChkSum = &H10 Then piDLChrW = piDLChrW & Chr(&H10)


        'an assembled data package example:  DLE, STX, $30db15<*,
        'DLE, "O"(4f), DLE,*, DLE, "00000" CR, LF (at end),
        'DLE, ETX, DLE, 0d, 09, DLE, 13h, DLE, 19h.
        'The first 15 bytes make up the data, and are used to calculate the
        'checksum as follows: DLE + STX + <*0db1530 + OpCode (p value) +
        'DLE + <* + DLE + "00000" CR + DLE + ETX + DLE + 0d DLE + 09
        'for this example: ($10 + $02 + $30 + $db + $15 + $3c + $2a +
        '$10 + $4f + $10 + $2a + $10 + 00+ 00+ 00+....=$1213 expressed
        ' as a 2 byte nibble value.

        '	Now put it all together and ship it out.

        If IOCBOutput = &H10 Then
            Sixteen = &H10

            gsAssembleDataPackageIOCB = Chr(16) + Chr(2) + psSiteNum + ChrW(piOpCode) & ChrW(Sixteen) & ChrW(Sixteen) & DL & Chr(16) & Chr(3) & piDLChrW
        Else

            gsAssembleDataPackageIOCB = Chr(16) + Chr(2) + psSiteNum + ChrW(piOpCode) & ChrW(IOCBOutput) & DL & Chr(16) & Chr(3) & piDLChrW
        End If
    End Function

    Public Shared Function oldGsAssembleDataPackage(ByVal piOpCode As Short, ByVal psSNum As String, ByVal psPWord As String) As String

        'Build a data package from the input data and create a data package
        'compatible with a Gold Series ECU.

        'Useage:  psDataPack = gsAssembleDataPackage(OpCode, SNum)
        'Typical OpCode values are found in the Enums.OptCodes

        Dim lsSNum As String
        Dim liCharCnt, liChkSum As Integer
        Dim iCounter, iCharLoops, lsPwChar, liPwPos As Short
        lsSNum = psSNum

        '	Add in the header:  DLE, STX, serial number, and opcode

        liCharCnt = 9
        liChkSum = 16 + 2 + piOpCode + 16 + 3          '16, 2, 3, 16, and OpCode required to begin the package

        For iCounter = 1 To 4
            liChkSum = liChkSum + Utils.AscB(Mid$(lsSNum, iCounter, 1))
        Next iCounter

        'Now add in the package tail (DLE, xxxCHRW lows, DLE, ETX, DLE, CHRW
        'of package length, DLE, ChrW(checksum), LF). Note that xxx-- in the
        'CommDriver there are no trailing characters to be added to a data package
        'Xxx--  the VT220 used custom fill characters to pad the end of the data
        'Xxx--  stream to get the correct number of bytes for the VT220.

        'Add the length of the Pw (if any) to the RUB chrW(to the Checksum
        'Note that all 10 bytes of the tail get transmitted when sending
        'data to an ECU even though only the 10, the length, and the
        'checksum bytes are included in the tail checksum.

        '	Add in the password an RUB entry for opcodes that require a password

        If piOpCode = Enums.OptCodes.GO_ONLINE OrElse piOpCode = Enums.OptCodes.GO_ONLINEKEPP OrElse piOpCode = Enums.OptCodes.DGA_GO_ONLINE Then
            psPWord = Utils.PadN(RTrim(psPWord) + Chr(&HD), 7)     'Pad on the ending RUB

            'make sure that any imbedded 10h values are doubled when
            'added to the data package. Also build the checksum value

            liPwPos = 0
            iCharLoops = Len(psPWord)
            For iCounter = 1 To iCharLoops
                liPwPos = liPwPos + 1
                liCharCnt = liCharCnt + 1
                lsPwChar = Utils.AscB(Mid$(psPWord, liPwPos, 1))                 ' get next PW character
                liChkSum = liChkSum + lsPwChar
                If lsPwChar = &H10 Then                      ' imbedded 10h found - double it
                    psPWord = Left$(psPWord, liPwPos) & ChrW(&H10) & Mid$(psPWord, liPwPos + 1)
                    liChkSum = liChkSum + &H10
                    liPwPos = liPwPos + 1                          ' increment to next char
                    liCharCnt = liCharCnt + 1
                End If
            Next iCounter
        Else
            psPWord = vbNullString
        End If

        Dim liLowChkSum, liHighChkSum As Short
        Dim lsDLChrW As String
        liLowChkSum = liCharCnt Mod 256                       ' low byte of the data package length
        liHighChkSum = (liCharCnt \ 256) Mod 256              ' high byte of the data package length
        liChkSum = liChkSum + liLowChkSum + liHighChkSum

        lsDLChrW = ChrW(liLowChkSum)
        If liLowChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Add in the high length to DLChrW()

        lsDLChrW = lsDLChrW & ChrW(liHighChkSum)
        If liHighChkSum = &H10 Then            ' add a DLE after the length if length = 10 hex.
            lsDLChrW = lsDLChrW & Chr(&H10)
            liChkSum = liChkSum + &H10            ' Don't forget that an extra DLE was inserted.
        End If

        '	Calculate the checksums for this data

        Dim liLoChkSum, liHiChkSum As Short
        liLoChkSum = liChkSum Mod 256
        liHiChkSum = (liChkSum \ 256) Mod 256

        '	Add in the checksums, but look for and expand any DLE"s that are
        '	found within the checksum itself.

        lsDLChrW = lsDLChrW & ChrW(liLoChkSum)
        If liLoChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)
        lsDLChrW = lsDLChrW & ChrW(liHiChkSum)
        If liHiChkSum = &H10 Then lsDLChrW = lsDLChrW & Chr(&H10)


        'an assembled data package example:  DLE, STX, $30db15<*,
        'DLE, "O"(4f), DLE,*, DLE, "00000" CR, LF (at end),
        'DLE, ETX, DLE, 0d, 09, DLE, 13h, DLE, 19h.
        'The first 15 bytes make up the data, and are used to calculate the
        'checksum as follows: DLE + STX + <*0db1530 + OpCode (p value) +
        'DLE + <* + DLE + "00000" CR + DLE + ETX + DLE + 0d DLE + 09
        'for this example: ($10 + $02 + $30 + $db + $15 + $3c + $2a +
        '$10 + $4f + $10 + $2a + $10 + 00+ 00+ 00+....=$1213 expressed
        ' as a 2 byte nibble value.

        '	Now put it all together and ship it out.

        oldGsAssembleDataPackage = Chr(&H10) & Chr(&H2) & lsSNum & ChrW(piOpCode) & psPWord & Chr(&H10) & Chr(&H3) & lsDLChrW

    End Function

End Class
