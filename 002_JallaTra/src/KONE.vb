' Builds the binary frames sent over TCP to the remote access-control peer, parses the frames it
' sends back, and writes closed-call events into the Alarm table. Most outgoing frames are put
' together the same way. KoneHeader makes a 9-byte header with a zero length, and KoneSubHeader1
' appends a 20-byte subheader carrying a message number from the shared counter and a timestamp.
' The body follows, and the total length is patched into bytes 1 to 4 last. IsConnected owns the
' socket held in a KONEConnection, replacing it and sending HeartBeat when needed, and Receive and
' Disconnect call it before using the socket. Receive keeps a cut-off frame in PartialFrame
' between reads and uses GetFloorInfo and InsertTransaction to log events, while the open and mask
' builders read floor rights from the database.
Imports System.Data.Common

Friend Class KONE

    ''' <summary>
    ''' Last message number handed out. It is shared by every frame built in the process and starts
    ''' at 0, so the first frame carries 1.
    ''' </summary>
    Private Shared msgNum As Integer = 0
    ''' <summary>
    ''' Returns the next message number for KoneSubHeader1, counting 1, 2, 3 and so on across all
    ''' connections.
    ''' </summary>
    Private Shared Function GetNextMsgNumber() As Integer
        msgNum += 1
        If msgNum > Integer.MaxValue Then
            msgNum = 1
        End If
        Return msgNum
    End Function

#Region "Commands"

    ''' <summary>
    ''' A Heartbeat message tells the peer that the ACMS is still alive and is used for active connection survelliance.
    ''' A peer sends a heart beat ONLY to an ACMS it has connected to. As long as the host has an active connection
    ''' with the heartbeat message that tells the ACMS working connection. A peer can send Heartbeat message multiple times.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function HeartBeat() As Byte()
        Try

            ' The frame is 17 bytes: the 9-byte header with its length already set, followed by an
            ' 8-byte timestamp.
            Dim cMagicByte As Integer = Enums.MessageOrder.BYTE_ORDER_LITTLE_ENDIAN
            Dim cLength As Integer = 17
            Dim cApplicationID As Integer = Enums.ApplicationID.APP_ACCESS_CONTROL
            Dim cMessageType As Integer = Enums.MessageType.MSG_HEARTBEAT

            Dim bArray(cLength - 1) As Byte
            bArray(0) = Convert.ToByte(cMagicByte)

            ' Every loop advances i before writing, so the length fills bytes 1 to 4. The
            ' application ID and message type are Integers, so their four bytes reach two past
            ' their 2-byte field. The following loop overwrites those upper bytes, which keeps
            ' only the low 16 bits of each and means these loops must run in this order.
            Dim i As Integer = 0
            For Each bItem As Byte In BitConverter.GetBytes(cLength)
                i += 1
                bArray(i) = bItem
            Next

            i = 4
            For Each bItem As Byte In BitConverter.GetBytes(cApplicationID)
                i += 1
                bArray(i) = bItem
            Next

            i = 6
            For Each bItem As Byte In BitConverter.GetBytes(cMessageType)
                i += 1
                bArray(i) = bItem
            Next

            i = 8
            ' The timestamp fills bytes 9 to 16, the last eight bytes of the 17-byte array.
            For Each bItem As Byte In BitConverter.GetBytes(SinceJanuary1601Stamp())
                i += 1
                bArray(i) = bItem
            Next

            Return bArray
        Catch ex As Exception
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        End Try
        ' Reached only after an exception; an empty array is returned rather than Nothing.
        Return New Byte() {}
    End Function

    ''' <summary>
    ''' A disconnect request requests the ACMS to close the network peer connected from local peer.
    ''' The request message triggers a corresponding disconnect indication and closes the network peer.
    ''' Disconnect message terminates the whole connection (closes the TCP connection), not just an individual
    ''' Application or Call.  After successfully Disconnected from the ACMS the disconnect is handled
    ''' like connection has broken down in unexcepted way (e.g. sudden connection loss)
    ''' There is no confirmation message for Disconnect.
    ''' </summary>
    ''' <param name="koneConnection"></param>
    ''' <remarks></remarks>
    Friend Shared Sub Disconnect(ByVal koneConnection As KONEConnection)
        ' Both Exit Sub paths still run the Finally block, so CloseSocket is called even when
        ' nothing was sent.
        Try
            If Not koneConnection.Sock.Connected Then Exit Sub
            ' IsConnected may itself close and reopen the socket; when it reports no connection,
            ' the frame is not sent.
            If Not IsConnected(koneConnection) Then Exit Sub

            ' The frame is 31 bytes: the 9-byte header, the 20-byte subheader with the DISCONNECT
            ' message type, and a 2-byte body repeating that type.
            Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
            Dim subheader() As Byte = KoneSubHeader1(Enums.ApplicationMessageType.DISCONNECT)
            ' ReDim Preserve grows header by the subheader's length and CopyTo writes the
            ' subheader into the new tail; every builder below uses this same append pattern.
            ReDim Preserve header(header.Length + subheader.Length - 1)
            subheader.CopyTo(header, header.Length - subheader.Length)

            Dim nT As Integer = Enums.ApplicationMessageType.DISCONNECT
            Dim appmessage(1) As Byte
            Dim i As Integer = 0
            For Each bitem As Byte In BitConverter.GetBytes(CType(nT, UInt16))
                appmessage(i) = bitem
                i += 1
            Next
            ReDim Preserve header(header.Length + appmessage.Length - 1)
            appmessage.CopyTo(header, header.Length - appmessage.Length)

            ' The length is patched only after the last append, because header.Length is then the
            ' final frame size. A size of 31 is written as 1F 00 00 00 in bytes 1 to 4.
            i = 1
            For Each bitem As Byte In BitConverter.GetBytes(header.Length)
                header(i) = bitem
                i += 1
            Next

            koneConnection.Sock.Send(header)

            ' Blocks the calling thread for two seconds between the send and the CloseSocket call
            ' in Finally.
            Threading.Thread.Sleep(2000)

        Catch ex As Exception
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        Finally
            CloseSocket(koneConnection)
        End Try
    End Sub

#End Region

#Region "Responses"


    ''' <summary>
    ''' Parses and processes incoming messages
    ''' </summary>
    ''' <param name="KONEConn"></param>
    Friend Shared Sub Receive(ByRef KONEConn As KONEConnection)
        ' The check sits outside the Try, so a call made while another is still reading returns
        ' without clearing IsReceiving for that other call.
        If KONEConn.IsReceiving Then Exit Sub

        Try
            KONEConn.IsReceiving = True

            ' Exit Sub here still runs Finally, so IsReceiving is reset.
            If Not IsConnected(KONEConn) Then Exit Sub

            ' VB array bounds are inclusive, so the buffer holds ReceiveBufferSize + 1 bytes
            ' before it is cut to the count actually read.
            Dim Buffer(KONEConn.Sock.ReceiveBufferSize) As Byte

            ' With the 1000 ms ReceiveTimeout set in IsConnected, an idle link makes this throw a
            ' SocketException after about a second, and the catch below absorbs it. A return of 0
            ' adds nothing to what an earlier read left.
            Dim rcvBytes As Integer = KONEConn.Sock.Receive(Buffer)
            Array.Resize(Buffer, rcvBytes)
            ' A frame that the last read cut short goes on with the bytes of this one.
            Buffer = KONEConn.PartialFrame.Concat(Buffer).ToArray()
            ' Cleared before parsing so an old fragment cannot be prepended twice; it is set again
            ' only when the loop stops on an incomplete frame.
            KONEConn.PartialFrame = {}
            ' Each pass handles the frame at the front of Buffer, and the end of the pass drops
            ' its Length bytes. Several frames from one read are therefore handled in order.
            While Buffer.Length > 0

                ' A frame whose header or body has not fully arrived is kept, as it was
                ' received, for the next read.
                If Buffer.Length < 9 Then
                    KONEConn.PartialFrame = Buffer
                    Exit While
                End If
                ' An unchanged copy of the 9-byte header. It is needed because the big-endian
                ' branch below reverses fields inside Buffer itself.
                Dim ReceivedHeader As Byte() = Buffer.Take(9).ToArray()

                ' Byte 0 gives the byte order of every multi-byte field in the frame.
                Dim MsgOrder As Enums.MessageOrder = CType(Buffer(0), Enums.MessageOrder)

                ' Reversing the length, application ID and message type fields in place lets the
                ' BitConverter reads below treat a big-endian frame like one built by KoneHeader.
                If MsgOrder = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                    Array.Reverse(Buffer, 1, 4)
                    Array.Reverse(Buffer, 5, 2)
                    Array.Reverse(Buffer, 7, 2)
                End If

                ' Declared size of the whole frame, header included. Example: bytes 1F 00 00 00
                ' give 31, which is a 9-byte header, a 20-byte subheader and a 2-byte body.
                Dim Length As Integer = BitConverter.ToUInt32(Buffer, 1)
                ' A length below the header size could not move the loop forward. Parsing stops,
                ' and since PartialFrame is already empty, the rest of this read is discarded.
                If Length < 9 Then Exit While
                ' Example: a 60-byte frame of which only 40 bytes have arrived. The original
                ' header bytes are copied back over any reversed ones, so the next read parses the
                ' same raw frame again. The fragment then waits in PartialFrame.
                If Buffer.Length < Length Then
                    Array.Copy(ReceivedHeader, Buffer, 9)
                    KONEConn.PartialFrame = Buffer
                    Exit While
                End If

                ' Values not defined in the enums match no Case below, and the frame is simply
                ' skipped by its length.
                Dim ApplicationID As Enums.ApplicationID = CType(BitConverter.ToUInt16(Buffer, 5), Enums.ApplicationID)
                Dim MessageType As Enums.MessageType = CType(BitConverter.ToUInt16(Buffer, 7), Enums.MessageType)
                ' Incoming timestamps are 100 ns ticks counted from this date, the same unit
                ' SinceJanuary1601Stamp sends, which are UTC, so this DateTime has Utc kind.
                Dim SinceJanuary1601Stamp As New DateTime(1601, 1, 1, 0, 0, 0, DateTimeKind.Utc)

                ' Message types with empty cases are accepted and skipped; only heartbeat and
                ' access-control frames have an effect.
                Select Case MessageType
                    Case Enums.MessageType.MSG_UNDEFINED

                    Case Enums.MessageType.MSG_DESTINATION_CALL

                        ' Every case here is empty, so destination-call frames are read and
                        ' skipped.
                        Dim appmsg As Enums.ApplicationMessageType = CType(BitConverter.ToUInt16(Buffer, 9), Enums.ApplicationMessageType)

                        Select Case appmsg
                            Case Enums.ApplicationMessageType.DOP_GLOBAL_DEFAULT_MASK

                            Case Enums.ApplicationMessageType.COP_GLOBAL_DEFAULT_MASK

                            Case Enums.ApplicationMessageType.DOP_DEFAULT_MASK

                            Case Enums.ApplicationMessageType.OPEN_DOP

                            Case Enums.ApplicationMessageType.COP_DEFAULT_MASK

                            Case Enums.ApplicationMessageType.OPEN_COP

                            Case Enums.ApplicationMessageType.DOP_CLOSED

                            Case Enums.ApplicationMessageType.COP_CLOSED

                            Case Enums.ApplicationMessageType.DOP_MESSAGE

                        End Select

                    Case Enums.MessageType.MSG_PARAMETER_STORAGE

                    Case Enums.MessageType.MSG_HEARTBEAT
                        ' The 8 bytes after the header are the peer's timestamp, the same layout
                        ' HeartBeat sends.
                        If MsgOrder = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                            Array.Reverse(Buffer, 9, 8)
                        End If


                        Dim HeartbeatMessage As Int64 = BitConverter.ToUInt64(Buffer, 9)

                        ' The first heartbeat marks the connection as live; CloseSocket clears the
                        ' flag again.
                        If Not KONEConn.HasHeartBeat Then
                            KONEConn.HasHeartBeat = True
                        End If

                    Case Enums.MessageType.MSG_ACCESS_CONTROL
                        ' Access-control frames carry the subheader built like KoneSubHeader1's:
                        ' message type at 9, message number at 13, transaction ID at 17 and
                        ' timestamp at 21. The body starts at byte 29.
                        If MsgOrder = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                            Array.Reverse(Buffer, 9, 2)
                            Array.Reverse(Buffer, 13, 4)
                            Array.Reverse(Buffer, 17, 4)
                            Array.Reverse(Buffer, 21, 8)
                        End If

                        Dim appmsg As Enums.ApplicationMessageType = CType(BitConverter.ToUInt16(Buffer, 9), Enums.ApplicationMessageType)

                        Dim AccessName As String = String.Empty

                        ' Passed to InsertTransaction as the one-character alarm status in both
                        ' closed-call cases.
                        Dim DirectionStatus As String = "C"

                        Select Case appmsg

                            Case Enums.ApplicationMessageType.DISCONNECT
                                If MsgOrder = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    Array.Reverse(Buffer, 29, 2)
                                End If
                                Dim APPresult As UInt16 = BitConverter.ToUInt16(Buffer, 29)

                                ' The socket is closed whatever the 2-byte result at byte 29 says.
                                ' Any later frames already in this buffer are still parsed.
                                CloseSocket(KONEConn)


                            Case Enums.ApplicationMessageType.DOP_CLOSED
                                ' Body layout from byte 29: kiosk (1 byte), floor (2), status (1),
                                ' destination (2), one byte not read, source (1), credential GUID
                                ' (16, at 37) and an 8-byte timestamp at 53. In big-endian frames
                                ' the GUID is reversed as a whole.
                                If MsgOrder = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    Array.Reverse(Buffer, 30, 2)
                                    Array.Reverse(Buffer, 33, 2)
                                    Array.Reverse(Buffer, 37, 16)
                                    Array.Reverse(Buffer, 53, 8)
                                End If

                                Dim APPKiosk As Integer = Buffer(29)
                                Dim APPFloor As UInt16 = BitConverter.ToUInt16(Buffer, 30)
                                Dim APPStatus As Integer = Buffer(32)
                                Dim APPDestination As UInt16 = BitConverter.ToUInt16(Buffer, 33)
                                Dim INTSource As Integer = Buffer(36)
                                Dim APPCred As Guid = New Guid(Buffer.Skip(37).Take(16).ToArray())
                                Dim APPTicks As Int64 = BitConverter.ToUInt64(Buffer, 53)
                                ' Ticks are added to the 1601 UTC base, so LongDate has Utc kind.
                                Dim LongDate As Date = SinceJanuary1601Stamp.AddTicks(APPTicks)
                                ' Status 1 records nothing. Status 2 is stored with TransType 2,
                                ' and any other status with 200.
                                If APPStatus = 1 Then Exit Select

                                Dim Site_ID As Guid
                                Dim Panel_ID As Guid
                                Dim Accesstype_ID As Guid
                                Dim PanelNumber As Integer

                                ' Takes the first non-deleted type 13 panel whose ECU matches the
                                ' kiosk and floor. With no match, Site_ID and Panel_ID stay
                                ' Guid.Empty and the transaction is still inserted with them.
                                Using dbconn As DbConnection = DAL.Common.GetNewConnection()
                                    Using dbcmd As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Panel.ID AS Panel_ID, Panel.Site_ID, Panel.Number " &
                                                                                        "FROM Panel WITH (NOLOCK) " &
                                                                                        "INNER JOIN ECU WITH (NOLOCK) ON ECU.Panel_ID = Panel.ID " &
                                                                                        "WHERE ECU.Kiosk = @Kiosk AND ECU.Floor_Number = @Floor_Number AND Panel.Type = 13 AND Panel.Deleted = 0 ", dbconn)
                                        dbcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Kiosk", DAL.DbDataType.Int, 4, APPKiosk))
                                        dbcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DAL.DbDataType.Int, 4, APPFloor))
                                        dbconn.Open()
                                        Using result As DbDataReader = dbcmd.ExecuteReader()
                                            If result.HasRows Then
                                                result.Read()
                                                Site_ID = CType(result("Site_ID"), Guid)
                                                Panel_ID = CType(result("Panel_ID"), Guid)
                                                PanelNumber = CInt(result("Number"))
                                            End If
                                        End Using
                                        dbconn.Close()
                                    End Using
                                End Using

                                ' GetFloorInfo fills Accesstype_ID and AccessName by reference
                                ' from the destination floor. Both stay empty when the panel or
                                ' the floor is not found.
                                If Panel_ID <> Guid.Empty Then
                                    GetFloorInfo(Accesstype_ID, AccessName, Panel_ID, APPDestination)
                                End If

                                ' The credential comes from the frame, not from the panel lookup;
                                ' 14 is the device type stored in both closed-call cases.
                                InsertTransaction(APPCred, Site_ID, Panel_ID, APPDestination, AccessName, Accesstype_ID, If(APPStatus = 2, 2, 200), 14, LongDate, DirectionStatus)

                            Case Enums.ApplicationMessageType.COP_CLOSED
                                ' COP bodies differ from DOP ones: kiosk at 29, a local port at
                                ' 30, status at 31, destination at 32-33, passenger GUID at 35-50
                                ' and source at 51. The time comes from the subheader timestamp at
                                ' byte 21.
                                If MsgOrder = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    Array.Reverse(Buffer, 32, 2)
                                    Array.Reverse(Buffer, 35, 16)
                                End If

                                Dim APPKiosk As Integer = Buffer(29)
                                Dim APPLocalPort As Integer = Buffer(30)
                                Dim APPStatus As UInt16 = Buffer(31)
                                Dim APPDestination As UInt16 = BitConverter.ToUInt16(Buffer, 32)
                                Dim APPpassenger_id As Guid = New Guid(Buffer.Skip(35).Take(16).ToArray())
                                Dim INTpassenger_source As Integer = Buffer(51)
                                Dim APPTicks As Int64 = BitConverter.ToUInt64(Buffer, 21)
                                Dim LongDate As Date = SinceJanuary1601Stamp.AddTicks(APPTicks)
                                If APPStatus = 1 Then Exit Select
                                Dim Site_ID As Guid
                                Dim Panel_ID As Guid
                                Dim Accesstype_ID As Guid
                                Dim PanelNumber As Integer

                                ' The panel is matched on kiosk alone, with no floor or panel-type
                                ' filter, and the first row returned is used.
                                Using dbconn As DbConnection = DAL.Common.GetNewConnection()
                                    Using dbcmd As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Panel.ID AS Panel_ID, Panel.Site_ID, Panel.Number " &
                                                                                        "FROM Panel WITH (NOLOCK) " &
                                                                                        "INNER JOIN ECU WITH (NOLOCK) ON ECU.Panel_ID = Panel.ID " &
                                                                                        "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = ECU.Bank_ID " &
                                                                                        "WHERE ECU.Kiosk = @Kiosk AND Panel.Deleted = 0 ", dbconn)
                                        dbcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Kiosk", DAL.DbDataType.Int, 4, APPKiosk))
                                        dbconn.Open()
                                        Using result As DbDataReader = dbcmd.ExecuteReader()
                                            If result.HasRows Then
                                                result.Read()
                                                Site_ID = CType(result("Site_ID"), Guid)
                                                Panel_ID = CType(result("Panel_ID"), Guid)
                                                PanelNumber = CInt(result("Number"))
                                            End If
                                        End Using
                                        dbconn.Close()
                                    End Using
                                End Using

                                If Panel_ID <> Guid.Empty Then
                                    GetFloorInfo(Accesstype_ID, AccessName, Panel_ID, APPDestination)
                                End If

                                InsertTransaction(APPpassenger_id, Site_ID, Panel_ID, APPDestination, AccessName, Accesstype_ID, If(APPStatus = 2, 2, 200), 14, LongDate, DirectionStatus)


                            ' The timestamp and the 2-byte result are decoded, but nothing is done
                            ' with them.
                            Case Enums.ApplicationMessageType.STATUS_RESPONSE
                                If MsgOrder = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    Array.Reverse(Buffer, 29, 2)
                                End If
                                Dim APPTicks As Int64 = BitConverter.ToUInt64(Buffer, 21)
                                Dim LongDate As Date = SinceJanuary1601Stamp.AddTicks(APPTicks)
                                Dim APPresult As UInt16 = BitConverter.ToUInt16(Buffer, 29)



                        End Select

                    Case Enums.MessageType.MSG_KMP

                    Case Enums.MessageType.MSG_EMC_TCP

                    Case Enums.MessageType.MSG_VERSION_NEGOATION

                    Case Enums.MessageType.MSG_EMC_TEST_TOOL

                End Select

                'Fold message

                Buffer = Buffer.Skip(Length).ToArray()
            End While

        Catch ex As Exception
            ' Any exception ends parsing of this read and is logged only when SharedValues.Debug
            ' is set. Bytes not yet parsed are lost unless PartialFrame was already set.
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        Finally
            ' Runs on every exit from the Try, including the early Exit Sub and exceptions.
            KONEConn.IsReceiving = False
        End Try


    End Sub

#End Region

#Region "ACMS 2.0 App Messages"
    ''' <summary>
    ''' Grant access for specific credential for this floors positions. Access level has to be configured in the KAC or KSS server.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function Open_DOPCOP(ByVal Cred_ID As Guid, ByVal p As Panel) As Byte()
        Dim idx As Integer = 0
        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
        ' SubType 1 panels get OPEN_DOP, and any other subtype gets OPEN_COP.
        Dim subheader() As Byte = KoneSubHeader1(If(p.SubType = 1, Enums.ApplicationMessageType.OPEN_DOP, Enums.ApplicationMessageType.OPEN_COP))
        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        ' The fixed part is 23 bytes for SubType 1: kiosk, 2-byte floor, 2-byte type, 16-byte
        ' credential and 2-byte count. Other subtypes use 22, where a 1-byte front/rear flag
        ' replaces the floor. One 4-byte mask per floor row is appended later.
        Dim appmessage(If(p.SubType = 1, 22, 21)) As Byte 'Byte Start 29 Long 1 {DOPRequestMessage = True: COPViaTypeRequestMessage = False}

        Dim MessageType As UInt16 = 10000
        Dim mask(0) As UInt32
        Select Case p.SubType
            Case 1
                Dim Kiosk As UInt16 = p.Kiosk
                Dim Floor As UInt16 = p.Floor_Number
                appmessage(idx) = Convert.ToByte(Kiosk)
                For Each bitem As Byte In BitConverter.GetBytes(Floor)
                    idx += 1
                    appmessage(idx) = bitem
                Next
            ' The front/rear byte is always 1 here.
            Case 2
                Dim Kiosk As UInt16 = p.Kiosk
                appmessage(idx) = Convert.ToByte(Kiosk)

                Dim FrontOrRear As UInt16 = 1
                idx += 1
                appmessage(idx) = Convert.ToByte(FrontOrRear)
        End Select

        For Each bitem As Byte In BitConverter.GetBytes(MessageType)
            idx += 1
            appmessage(idx) = bitem
        Next

        For Each bitem As Byte In Cred_ID.ToByteArray
            idx += 1
            appmessage(idx) = bitem
        Next


        ' sp_GetKONEAccess supplies the floor rows for this credential, site and panel. Its row
        ' count and its Number, DF and DR columns shape the rest of the body.
        Dim m_dt As New DataTable
        Using cmd As DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, p.Site_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DAL.DbDataType.UniqueIdentifier, 16, Cred_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, p.ID))
            DAL.Common.FillDataTable(cmd, m_dt)
        End Using

        ' The 2-byte row count comes before the masks; CType throws an OverflowException above
        ' 65535 rows.
        For Each bitem As Byte In BitConverter.GetBytes(CType(m_dt.Rows.Count, UInt16))
            idx += 1
            appmessage(idx) = bitem
        Next

        Dim V_DSTName As String = String.Empty
        Dim strDevice As String = String.Format("Credential {1}{0}{0}{2}:{0}{0}", Environment.NewLine, V_DSTName, If(p.SubType = 1, String.Format("DOP {0}   Floor {1} ", p.Kiosk, p.Floor_Number), String.Format("COP {0} ", p.Kiosk)))


        Dim m As UInt32 = 0

        ' Each row becomes one little-endian UInt32: the floor number, with bit 24 set when DF is
        ' true and bit 25 when DR is true. Example: floor 5 with DF only gives 5 Or 16777216 =
        ' 16777221, sent as 05 00 00 01.
        For Each row In m_dt.Rows
            Dim strfloor As String = String.Format("Floor {1}{0}", Environment.NewLine, row("Number"))

            m = row("Number")
            If row("DF") Then
                m = m Or 16777216&
            End If
            strfloor &= String.Format("Destination Front: {0} ", If(row("DF"), "True", "False"))
            If row("DR") Then
                m = m Or 33554432L
            End If
            strfloor &= String.Format("  Destination Rear: {0} ", If(row("DR"), "True", "False"))
            strDevice &= String.Format("{1}{0}", Environment.NewLine, strfloor)

            ' Grows the body by exactly four bytes per row before writing, while idx keeps
            ' pointing at the last byte written.
            ReDim Preserve appmessage(appmessage.Length + 3)
            For Each bitem As Byte In BitConverter.GetBytes(m)
                idx += 1
                appmessage(idx) = bitem
            Next
        Next
        ReDim Preserve header(header.Length + appmessage.Length - 1)
        appmessage.CopyTo(header, header.Length - appmessage.Length)

        ' Patching the length last writes the final frame size. A SubType 1 frame with three floor
        ' rows is 9 + 20 + 23 + 12 = 64 bytes.
        idx = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(idx) = bitem
            idx += 1
        Next


        Return header
    End Function

    ''' <summary>
    ''' Grant access for specific credential for this floors destination of position. Access level has to be configured in the KAC or KSS server.
    ''' </summary>
    ''' <param name="Cred_ID">The Credential ID.</param>
    ''' <param name="p">The Panel.</param>
    ''' <param name="destinationFloor">The Destination Floor.</param>
    ''' Tcp DATA to send acms 2.0:
    ''' 04 00 00 00 82 00 02 00 0a 00 81 00 00 00 00 00 00 00 00 00 00 00 05 00 0a 00 00 00 00 01 02 07 00 00 00 00 00 00 00 7c 00 00 00 bc 02 00 00 10 27 14 46 03 02 51 66 91 c0 3f e4 48 84 aa b9 77 88 65 e3 7a 47 00 03 ff ff ff ff 19 00 00 00 05 00 00 00 00 00 00 00
    '''         06 00 00 00 04 00 00 01 ff ff ff ff
    '''         00 00 00 00 00 00 00 00 - padding
    '''         00 00 00 00 00 00 00 00 
    '''         0a 00 00 00 - 10 floors
    '''         00 00 00 00 - BIT 31 (MSB) = Front, BIT 30 = Rear; Floor number going up from bit 0....may vary depending on COP usage from the facility.
    '''         10 00 00 00 
    '''         10 00 10 00 
    '''         20 00 00 00 
    '''         pas 20 00 20 00 
    '''         valte 40 00 00 00 
    '''         40 00 40 00 
    '''         80 00 00 00
    '''         80 00 80 00
    '''         01 00 00 00
    ''' Tcp DATA to send acms 3.0:
    ''' 04 00 00 00 82 00 02 00 0a 00 81 00 00 00 00 00 00 00 00 00 00 00 05 00 0a 00 00 00 00 01 02 07 00 00 00 00 00 00 00 7c 00 00 00 bc 02 00 00 10 27 14 46 03 02 51 66 91 c0 3f e4 48 84 aa b9 77 88 65 e3 7a 47 00 03 ff ff ff ff 19 00 00 00 05 00 00 00 00 00 00 00 06 00 00 00 06 00 00 01 ff ff 00 00 00 00 00 00 00 00 00 00 00 a0 00 01 00 00 00 
    Friend Shared Function Open_DOP_Destination(ByVal Cred_ID As Guid, ByVal p As Panel, ByVal destinationFloor As Byte) As Byte()
        ' Only SubType 1 panels have the floor field this body uses; other panels raise an
        ' exception before anything is read.
        If p.SubType <> 1 Then
            Throw New Exception("Open_DOP_Destination: DOP Only")
        End If


        Dim idx As Integer = 0
        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
        Dim subheader() As Byte = KoneSubHeader1(Enums.ApplicationMessageType.OPEN_DOP)
        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        ' Same 23-byte fixed part as the SubType 1 path of Open_DOPCOP, with masks appended per
        ' row.
        Dim appmessage(22) As Byte 'Byte Start 29 Long 1 {DOPRequestMessage = True: COPViaTypeRequestMessage = False}

        Dim MessageType As UInt16 = 10000
        Dim mask(0) As UInt32

        Dim Kiosk As UInt16 = p.Kiosk
        Dim Floor As UInt16 = p.Floor_Number
        appmessage(idx) = Convert.ToByte(Kiosk)
        For Each bitem As Byte In BitConverter.GetBytes(Floor)
            idx += 1
            appmessage(idx) = bitem
        Next

        For Each bitem As Byte In BitConverter.GetBytes(MessageType)
            idx += 1
            appmessage(idx) = bitem
        Next

        For Each bitem As Byte In Cred_ID.ToByteArray
            idx += 1
            appmessage(idx) = bitem
        Next

        Dim m_dt As New DataTable
        Using cmd As DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, p.Site_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DAL.DbDataType.UniqueIdentifier, 16, Cred_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, p.ID))
            DAL.Common.FillDataTable(cmd, m_dt)
        End Using

        For Each bitem As Byte In BitConverter.GetBytes(CType(m_dt.Rows.Count, UInt16))
            idx += 1
            appmessage(idx) = bitem
        Next

        Dim strfloor As String = String.Empty


        Dim m As UInt32 = 0

        ' Every row is still sent, but only the row whose Number equals destinationFloor gets its
        ' DF and DR flags. Example: destinationFloor 7, with rows 6 and 7 both having DF, gives 06
        ' 00 00 00 then 07 00 00 01.
        For Each row In m_dt.Rows
            m = row("Number")
            If row("Number") = destinationFloor Then
                If row("DF") Then
                    m = m Or 16777216&
                End If
                If row("DR") Then
                    m = m Or 33554432L
                End If
            End If

            ReDim Preserve appmessage(appmessage.Length + 3)
            For Each bitem As Byte In BitConverter.GetBytes(m)
                idx += 1
                appmessage(idx) = bitem
            Next
        Next

        ReDim Preserve header(header.Length + appmessage.Length - 1)
        appmessage.CopyTo(header, header.Length - appmessage.Length)

        idx = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(idx) = bitem
            idx += 1
        Next

        Return header
    End Function

    ''' <summary>
    ''' Set client behave according to the capability of map to the device, which view is used. Applies to DOP clients only.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function Dop_Message(ByVal p As Panel) As Byte()
        Dim idx As Integer = 0
        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
        Dim subheader() As Byte = KoneSubHeader1(Enums.ApplicationMessageType.DOP_MESSAGE)
        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        ' The body is 5 bytes: kiosk, 2-byte floor and the 2-byte configuration message type,
        ' making a 34-byte frame.
        Dim appmessage(4) As Byte
        Dim Kiosk As UInt16 = p.Kiosk
        Dim Floor As UInt16 = p.Floor_Number
        appmessage(idx) = Convert.ToByte(Kiosk)
        For Each bitem As Byte In BitConverter.GetBytes(Floor)
            idx += 1
            appmessage(idx) = bitem
        Next

        For Each bitem As Byte In BitConverter.GetBytes(CType(Enums.ACMS_3_DOPConfigurationMsgType.ACMS3_DCMT_HAS_COP_CALL_TYPE, UInt16))
            idx += 1
            appmessage(idx) = bitem
        Next
        ReDim Preserve header(header.Length + appmessage.Length - 1)
        appmessage.CopyTo(header, header.Length - appmessage.Length)
        idx = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(idx) = bitem
            idx += 1
        Next

        Return header
    End Function

    ''' <summary>
    ''' Grant access for specific credential for this floors block or shadow/phantom block. Access level has to be configured in the KAC or KSS server.
    ''' </summary>
    ''' <param name="Cred_ID">The Credential ID.</param>
    ''' <param name="p">The Panel.</param>
    ''' Tcp DATA to send:
    ''' 04 00 00 00 82 00 02 00 0b 00 81 00 00 00 00 00 00 00 00 00 00 00 05 00 0a 00 00 00 00 01 02 07 00 00 00 00 00 00 00 4c 00 00 00 bc 02 00 00 10 27 14 46 03 02 51 66 91 c0 3f e4 48 84 aa b9 77 88 65 e3 7a 47 66 19 00 03 ff ff ff ff 19 00 00 00 05 00 00 00 00 00 00 00 
    '''     0a 00 - 10 floors
    '''     00 00 00 00 - BIT 31 (MSB) = Front, BIT 30 = Rear; Floor number going up from bit 0....may vary depending on COP usage from the facility.
    '''     10 00 00 00 
    '''     10 00 10 00 
    '''     20 00 00 00 
    '''     pas 20 00 20 00 
    '''     valte 40 00 00 00 
    '''     40 00 40 00 
    '''     80 00 00 00
    '''     80 00 80 00
    '''     01 00 00 00
    Friend Shared Function Open_DOP_CallType(ByVal Cred_ID As Guid, ByVal p As Panel) As Byte()
        Dim idx As Integer = 0
        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
        Dim subheader() As Byte = KoneSubHeader1(Enums.ApplicationMessageType.OPEN_DOP_WITH_CALL_TYPES)
        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        ' Fixed part: kiosk, 2-byte floor, 2-byte configuration message type and 16-byte
        ' credential. The floor count then sits in the single byte at offset 21, and the masks
        ' follow from offset 22.
        Dim appmessage(22) As Byte
        Dim messagetype As UInt16 = Enums.ACMS_3_DOPConfigurationMsgType.ACMS3_DOP_SET_BEHAVIOUR_ACCORDING_TO_MAP_REQUEST

        Dim mask(0) As UInt32

        Dim Kiosk As UInt16 = p.Kiosk
        Dim Floor As UInt16 = p.Floor_Number
        appmessage(idx) = Convert.ToByte(Kiosk)
        For Each bitem As Byte In BitConverter.GetBytes(Floor)
            idx += 1
            appmessage(idx) = bitem
        Next

        For Each bitem As Byte In BitConverter.GetBytes(messagetype)
            idx += 1
            appmessage(idx) = bitem
        Next

        For Each bitem As Byte In Cred_ID.ToByteArray
            idx += 1
            appmessage(idx) = bitem
        Next


        Dim m_dt As New DataTable
        Using cmd As DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, p.Site_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DAL.DbDataType.UniqueIdentifier, 16, Cred_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, p.ID))
            DAL.Common.FillDataTable(cmd, m_dt)
        End Using

        Dim mapsize As UInt16 = CType(m_dt.Rows.Count, UInt16)


        idx += 1
        ' Convert.ToByte throws an OverflowException when the panel has more than 255 floor rows,
        ' so no frame is built.
        appmessage(idx) = Convert.ToByte(mapsize)

        Dim m As UInt32 = 0

        ' Same mask encoding as Open_DOPCOP: the floor number plus bit 24 for DF and bit 25 for
        ' DR.
        For Each row In m_dt.Rows
            m = row("Number")
            If row("DF") Then
                m = m Or 16777216&
            End If
            If row("DR") Then
                m = m Or 33554432L
            End If

            ReDim Preserve appmessage(appmessage.Length + 3)
            For Each bitem As Byte In BitConverter.GetBytes(m)
                idx += 1
                appmessage(idx) = bitem
            Next
        Next


        ReDim Preserve header(header.Length + appmessage.Length - 1)
        appmessage.CopyTo(header, header.Length - appmessage.Length)

        idx = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(idx) = bitem
            idx += 1
        Next

        Return header

    End Function


    ''' <summary>
    ''' Builds the site-wide default mask frame for DOP or COP panels from the KONEGLobalMask rows
    ''' for the given state, with one 4-byte mask per floor.
    ''' </summary>
    Friend Shared Function Global_Mask(ByVal Site_ID As Guid, ByVal MaskType As Enums.MaskType, ByVal state As Enums.State) As Byte()
        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
        Dim subheader() As Byte = KoneSubHeader1(If(MaskType = Enums.MaskType.DOP, Enums.ApplicationMessageType.DOP_GLOBAL_DEFAULT_MASK, Enums.ApplicationMessageType.COP_GLOBAL_DEFAULT_MASK))
        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        ' The body is sized from the largest bank floor count: 4 fixed bytes (status, a zero byte,
        ' the 2-byte floor count) plus 4 per floor. Example: 12 floors give 4 + 48 = 52 bytes.
        Dim MaxFloors As UInt16 = GetSiteBankMaxFloorsUsed(Site_ID)
        Dim PanelMask(MaxFloors * 4 + 3) As Byte

        ' Disconnected gives status 1, Connected gives 2, and any other state gives 0.
        Dim Status As UInt16
        If state = Enums.State.Disconnected Then
            Status = Status Or &H1
        End If

        If state = Enums.State.Connected Then
            Status = Status Or &H2

        End If


        PanelMask(0) = Convert.ToByte(Status)

        Dim i As Integer = 2

        Dim dt As New DataTable

        Using dbc As DbCommand = DAL.Common.GetNewCommand("SELECT Floor_Number, [Type], [State], Source_Front, Source_Rear, " &
                "Destination_Front, Destination_Rear " &
                "FROM KONEGLobalMask WHERE Site_ID = @Site_ID AND [Type] = @Type AND [State] = @State ORDER BY Floor_Number")
            dbc.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
            dbc.Parameters.Add(DAL.Common.CreateParameterWithValue("@State", DAL.DbDataType.Int, 4, state))
            dbc.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DAL.DbDataType.Int, 4, MaskType))
            DAL.Common.FillDataTable(dbc, dt)
        End Using


        For Each bitem As Byte In BitConverter.GetBytes(MaxFloors)
            PanelMask(i) = bitem
            i += 1
        Next

        Dim m_strDevice As String = String.Format("Global {1} Mask: {0}{0}", Environment.NewLine, If(state = Enums.State.Connected, "Connected", "Disconnected"))

        Dim m As Integer

        ' Rows come sorted by Floor_Number and are written one after another from offset 4,
        ' whatever gaps the numbering has. The loop stops at the first floor above MaxFloors, and
        ' slots left unwritten stay zero.
        For Each row In dt.Rows
            If row("Floor_Number") > MaxFloors Then Exit For
            Dim m_strFloor As String = String.Format("Floor {1}{0}", Environment.NewLine, row("Floor_Number"))
            m = 0

            If row("Destination_Front") Then
                m = m Or &H1
            End If
            m_strFloor &= String.Format("Destination Front: {0} ", If(row("Destination_Front"), "True", "False"))

            If row("Destination_Rear") Then
                m = m Or &H2
            End If
            m_strFloor &= String.Format("  Destination Rear: {0} ", If(row("Destination_Rear"), "True", "False"))

            If MaskType = Enums.MaskType.DOP Then
                If row("Source_Front") Then
                    m = m Or &H8
                End If

                m_strFloor &= String.Format("  Source Front: {0} ", If(row("Source_Front"), "True", "False"))

                If row("Source_Rear") Then
                    m = m Or &H10
                End If
                m_strFloor &= String.Format("  Source Rear: {0} ", If(row("Source_Rear"), "True", "False"))

            End If
            m_strDevice &= String.Format("{1}{0}", Environment.NewLine, m_strFloor)
            For Each bitem As Byte In BitConverter.GetBytes(m)
                PanelMask(i) = bitem
                i += 1
            Next
        Next

        ReDim Preserve header(header.Length + PanelMask.Length - 1)
        PanelMask.CopyTo(header, header.Length - PanelMask.Length)

        i = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(i) = bitem
            i += 1
        Next

        Return header
    End Function
    ''' <summary>
    ''' Builds the per-panel mask frame for a SubType 1 panel or another panel. Connected mode uses
    ''' the connected-mode floor rights, and any other state uses the stored KONEMask rows.
    ''' </summary>
    Friend Shared Function Specific_Mask(ByVal p As Panel, ByVal state As Enums.State) As Byte()
        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
        ' Subtype 1 uses subheader message type 3, and every other subtype uses 5.
        Dim subheader() As Byte = KoneSubHeader1(If(p.SubType = 1, 3, 5))
        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        Dim dt As New DataTable
        Using dbc As DbCommand = DAL.Common.GetNewCommand()
            dbc.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, p.ID))
            ' Connected uses sp_GetKONEConnectedMask, whose rows carry Number, Status and on/off
            ' mode columns. Otherwise KONEMask rows carry Floor_Number and Destination_Front/Rear.
            ' The loop below reads whichever columns the chosen source returns.
            If state = Enums.State.Connected Then
                dbc.CommandType = CommandType.StoredProcedure
                dbc.CommandText = "sp_GetKONEConnectedMask"

                DAL.Common.FillDataTable(dbc, dt)
            Else
                dbc.CommandText = "SELECT Floor_Number, [State], Destination_Front, Destination_Rear FROM KONEMask WHERE Panel_ID = @Panel_ID ORDER BY Floor_Number"
                DAL.Common.FillDataTable(dbc, dt)
            End If

        End Using

        ' The body is 8 bytes plus 4 per row for SubType 1 (status, zero, kiosk, 2-byte floor,
        ' 2-byte count). Other subtypes use 7 plus 4 per row, with kiosk and a front/rear byte
        ' instead of the floor. Example: 10 rows on a SubType 1 panel give 48 bytes.
        Dim max As UInt16 = CType(dt.Rows.Count, UInt16)

        Dim appmessage((If(p.SubType = 1, 8 + (max * 4) - 1, 7 + (max * 4) - 1))) As Byte

        Dim m As UInt16 = 0

        If state = Enums.State.Disconnected Then
            m = m Or &H1
        End If

        If state = Enums.State.Connected Then
            m = m Or &H2
        End If

        appmessage(0) = Convert.ToByte(m)

        ' b marks the next byte to write. The SubType 1 floor goes to bytes 3 and 4, while the
        ' other branch moves b to 4 after its front/rear byte, so the count lands at 5 or 4.
        Dim b As Integer = 3

        If p.SubType = 1 Then
            Dim Kiosk As UInt16 = p.Kiosk
            appmessage(2) = Convert.ToByte(Kiosk)
            For Each iIdx As Byte In BitConverter.GetBytes(CType(p.Floor_Number, UInt16))
                appmessage(b) = iIdx
                b += 1
            Next
        Else
            Dim Kiosk As UInt16 = p.Kiosk
            appmessage(2) = Convert.ToByte(Kiosk)
            Dim FrontOrRear As UInt16 = 1
            appmessage(3) = Convert.ToByte(FrontOrRear)
            b = 4
        End If

        For Each bitem As Byte In BitConverter.GetBytes(max)
            appmessage(b) = bitem
            b += 1
        Next

        Dim strDevice As String = String.Format("Specific {1} mask {2}:{0}{0}", Environment.NewLine, If(state = Enums.State.Connected, "Connected", "Disconnected"), If(p.SubType = 1, String.Format("DOP {0}   Floor {1} ", p.Kiosk, p.Floor_Number), String.Format("COP {0} ", p.Kiosk)))

        Dim floorMask As Integer

        For Each row In dt.Rows

            If dt.Columns.Contains("Floor_Number") Then
                ' A row numbered above the row count ends the loop, whichever column holds the
                ' floor number.
                If row("Floor_Number") > max Then Exit For
            End If
            If dt.Columns.Contains("Number") Then
                If row("Number") > max Then Exit For
            End If
            Dim strfloor As String = String.Format("Floor {1}{0}", Environment.NewLine, If(row.Table.Columns.Contains("Number"), row("Number"), row("Floor_Number")))

            floorMask = 0
            ' Connected rows use the OnMode columns when Status is 1 and the OffMode columns
            ' otherwise; both set bit 0 for front and bit 1 for rear.
            If state = Enums.State.Connected Then
                If row("Status") = 1 Then
                    If row("DestinationFrontOnMode") Then
                        floorMask = floorMask Or &H1
                    End If
                    strfloor &= String.Format("Destination Front: {0} ", If(row("DestinationFrontOnMode"), "True", "False"))
                    If row("DestinationRearOnMode") Then
                        floorMask = floorMask Or &H2
                    End If
                    strfloor &= String.Format("  Destination Rear: {0} ", If(row("DestinationRearOnMode"), "True", "False"))
                Else
                    If row("DestinationFrontOffMode") Then
                        floorMask = floorMask Or &H1
                    End If
                    strfloor &= String.Format("Destination Front: {0} ", If(row("DestinationFrontOffMode"), "True", "False"))
                    If row("DestinationRearOffMode") Then
                        floorMask = floorMask Or &H2
                    End If
                    strfloor &= String.Format("  Destination Rear: {0} ", If(row("DestinationRearOffMode"), "True", "False"))
                End If
            Else
                If row("Destination_Front") Then
                    floorMask = floorMask Or &H1
                End If
                strfloor &= String.Format("Destination Front: {0} ", If(row("Destination_Front"), "True", "False"))
                If row("Destination_Rear") Then
                    floorMask = floorMask Or &H2
                End If
                strfloor &= String.Format("  Destination Rear: {0} ", If(row("Destination_Rear"), "True", "False"))
            End If

            strDevice &= String.Format("{1}{0}", Environment.NewLine, strfloor)
            For Each bitem As Byte In BitConverter.GetBytes(floorMask)
                appmessage(b) = bitem
                b += 1
            Next

        Next


        ReDim Preserve header(header.Length + appmessage.Length - 1)
        appmessage.CopyTo(header, header.Length - appmessage.Length)
        b = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(b) = bitem
            b += 1
        Next

        Return header
    End Function
    ''' <summary>
    ''' Builds a destination-call frame with a fixed 27-byte body. It holds a 2-byte kiosk, a 2-byte
    ''' local port of 0, an access type byte and the 16-byte passenger GUID. Then come originating
    ''' floor, aborted (255), destination floor, side, notice delay (1) and aux field (255), one
    ''' byte each.
    ''' </summary>
    Friend Shared Function DESTINATION_CALL(ByVal passenger_id As Guid, ByVal p As Panel, ByVal destinationFloor As UInt16, ByVal destinationSide As UInt16) As Byte()

        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_DESTINATION_CALL, Enums.MessageType.MSG_DESTINATION_CALL)
        Dim subheader() As Byte = KoneSubHeader1(Enums.ApplicationMessageTypeRCGIF.DESTINATION_CALL)
        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        Dim i As Integer = 0
        Dim payload(26) As Byte

        Dim kiosk As UInt16 = CType(p.Kiosk, UInt16)
        Dim localport As UInt16 = 0
        Dim accesstype As UInt16 = Enums.AccessType.ONBOARD_ACCESS
        Dim OriginatingFloor As UInt16 = CType(p.Floor_Number, UInt16)
        Dim aborted As UInt16 = 255
        Dim destinationfloor1 As UInt16 = destinationFloor
        Dim destinationside1 As UInt16 = destinationSide
        Dim destinationnoticedelay As UInt16 = 1
        Dim numetic_aux_field As UInt16 = 255

        For Each bitem As Byte In BitConverter.GetBytes(kiosk)
            payload(i) = bitem
            i += 1
        Next

        For Each bitem As Byte In BitConverter.GetBytes(localport)
            payload(i) = bitem
            i += 1
        Next

        payload(i) = Convert.ToByte(accesstype)
        i += 1
        For Each bitem As Byte In passenger_id.ToByteArray
            payload(i) = bitem
            i += 1
        Next

        ' Convert.ToByte throws an OverflowException for floor or side values above 255, so no
        ' frame is returned.
        payload(i) = Convert.ToByte(OriginatingFloor)
        i += 1
        payload(i) = Convert.ToByte(aborted)
        i += 1
        payload(i) = Convert.ToByte(destinationfloor1)
        i += 1
        payload(i) = Convert.ToByte(destinationside1)
        i += 1
        payload(i) = Convert.ToByte(destinationnoticedelay)
        i += 1
        payload(i) = Convert.ToByte(numetic_aux_field)
        i += 1

        ReDim Preserve header(header.Length + payload.Length - 1)
        payload.CopyTo(header, header.Length - payload.Length)

        i = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(i) = bitem
            i += 1
        Next

        Return header

    End Function

    ''' <summary>
    ''' Builds a 64-byte YOUR_TRANSPORTATION frame whose 35-byte body holds only the passenger GUID;
    ''' the other body bytes stay zero.
    ''' </summary>
    Friend Shared Function Tansportation_Message(ByVal passenger_id As Guid, ByVal p As Panel) As Byte()
        Dim header() As Byte = KoneHeader(Enums.ApplicationID.APP_DESTINATION_CALL, Enums.MessageType.MSG_DESTINATION_CALL)
        Dim subheader() As Byte = KoneSubHeader1(Enums.ApplicationMessageTypeRCGIF.YOUR_TRANSPORTATION)

        ReDim Preserve header(header.Length + subheader.Length - 1)
        subheader.CopyTo(header, header.Length - subheader.Length)

        Dim idx As Integer = 0

        Dim appmessage(34) As Byte
        Dim p_id As Byte() = passenger_id.ToByteArray
        ' idx is advanced before each write, so the GUID fills body bytes 1 to 16.
        idx = 0
        For Each bitem As Byte In p_id
            idx += 1
            appmessage(idx) = bitem
        Next
        ReDim Preserve header(header.Length + appmessage.Length - 1)
        appmessage.CopyTo(header, header.Length - appmessage.Length)
        idx = 1
        For Each bitem As Byte In BitConverter.GetBytes(header.Length)
            header(idx) = bitem
            idx += 1
        Next

        Return header
    End Function

#End Region

#Region "Communications"

    ''' <summary>
    ''' Returns whether koneConnection.Sock is connected after checking it. The socket is closed
    ''' when it is stale or points at the wrong host or port, and a new one is opened when needed. A
    ''' call that ends without a connection also sleeps one second in Finally.
    ''' </summary>
    Friend Shared Function IsConnected(ByRef koneConnection As KONEConnection) As Boolean
        Try
            ' Make sure if there are any questions, if the connection is in question the close it
            ' i.e. Poll and available, if the clients connection is supposed to be open but it isn't
            ' close it.

            ' Don't call close if the socket is Nothing but the connection variable is valid
            ' it would just cause an error for trying to close something that was already closed.
            ' just creat a new socket instead.
            If Not IsConnectionAlive(koneConnection.Sock) AndAlso koneConnection.Sock.Connected Then CloseSocket(koneConnection)

            ' this code should be the last resort for making a connection that seems 
            ' to be identified, but the connection information doesn't match with existing connection?
            ' just close it, and it will reopen with the correct connection information hopefully.
            If koneConnection.Sock.Connected AndAlso TypeOf (koneConnection.Sock.RemoteEndPoint) Is Net.IPEndPoint Then
                ' The live endpoint's address string and port must equal Host and Port. Any
                ' difference closes the socket, so the block below connects again to the
                ' configured endpoint.
                If CType(koneConnection.Sock.RemoteEndPoint, Net.IPEndPoint).Address.ToString() <> koneConnection.Host OrElse CType(CType(koneConnection.Sock.RemoteEndPoint, Net.IPEndPoint).Port, Double) <> koneConnection.Port Then
                    CloseSocket(koneConnection)
                End If
            End If

            If Not koneConnection.Sock.Connected Then

                CloseSocket(koneConnection)

                ' Create a new connection
                koneConnection.Sock = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp) With {.ReceiveTimeout = 1000, .SendTimeout = 5000}
                Try
                    ' A failed connect is only logged as info; the Connected check below decides
                    ' what follows.
                    koneConnection.Sock.Connect(koneConnection.Host, CInt(koneConnection.Port))
                Catch ex As Exception
                    ErrorManagement.LogInfo(ex.Message)
                End Try
                ' try to connect to the remote port, and wait to see what response it gives.
                If koneConnection.Sock.Connected Then
                    ErrorManagement.LogInfo(String.Format("Connection Made To Network Port : {0}:{1}", koneConnection.Host, koneConnection.Port))
                    ' A heartbeat is sent as soon as the new link is open.
                    koneConnection.Sock.Send(HeartBeat())
                End If
            End If
        Catch dUnhandledSException As Net.Sockets.SocketException
            ' On a socket error the socket is closed and its now disconnected state is returned;
            ' Finally still logs the failure and sleeps.
            CloseSocket(koneConnection)
            Return koneConnection.Sock.Connected
        Catch ex As Exception

            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
            Return koneConnection.Sock.Connected
        Finally
            ' Runs on every return path, so each call that ends without a connection logs an error
            ' and blocks for one second.
            If Not koneConnection.Sock.Connected Then
                ErrorManagement.LogError(String.Format("Failed to open Network Port : {0}:{1}", koneConnection.Host, koneConnection.Port))
                Threading.Thread.Sleep(1000)
            End If
        End Try
        Return koneConnection.Sock.Connected
    End Function


    ''' <summary>
    ''' Shuts the socket down, then disconnects it with reuse allowed. Each step has its own Try, so
    ''' a failure in the first does not skip the second. Errors are ignored, and the heartbeat flag
    ''' is then cleared.
    ''' </summary>
    Private Shared Sub CloseSocket(ByRef koneConnection As KONEConnection)
        Try
            koneConnection.Sock.Shutdown(Net.Sockets.SocketShutdown.Both)
        Catch dUnhandledException As Exception

        End Try
        Try
            koneConnection.Sock.Disconnect(True)
        Catch dUnhandledException As Exception
        End Try

        ' we have Disconnected from the panel, so that means there is no heartbeat anymore
        koneConnection.HasHeartBeat = False
    End Sub

    ''' <summary>
    ''' A status poll is used to verify the connection is not broken
    ''' </summary>
    ''' <param name="socket"></param>
    ''' <returns></returns>
    Private Shared Function IsConnectionAlive(ByVal socket As Net.Sockets.Socket) As Boolean
        Try
            ' Poll with SelectRead is true when data is waiting or the peer has closed or reset
            ' the link. Not readable means alive, and readable with bytes available means alive
            ' with data queued. Readable with zero bytes means the peer closed. A SocketException
            ' counts as dead.
            Return Not socket.Poll(1, Net.Sockets.SelectMode.SelectRead) OrElse socket.Available <> 0
        Catch dUnhandledSException As Net.Sockets.SocketException

            Return False
        End Try
    End Function

#End Region

#Region "Header Setup Functions"


    ''' <summary>
    ''' Returns the 9-byte header. Byte 0 is the little-endian marker, and bytes 1-4 hold a zero
    ''' length that the caller patches after appending everything. Bytes 5-6 carry the application
    ''' ID and 7-8 the message type.
    ''' </summary>
    Private Shared Function KoneHeader(ByVal ApplicationID As Enums.ApplicationID, ByVal MessageType As Enums.MessageType) As Byte()
        Dim cMagicByte As Integer = Enums.MessageOrder.BYTE_ORDER_LITTLE_ENDIAN
        Dim cLength As Integer
        Dim idx As Integer = 0


        Dim header(8) As Byte
        header(0) = Convert.ToByte(cMagicByte)
        For Each bItem As Byte In BitConverter.GetBytes(cLength)
            idx += 1
            header(idx) = bItem
        Next

        idx = 4
        ' Convert.ToUInt16 throws an OverflowException for enum values outside 0 to 65535.
        For Each bItem As Byte In BitConverter.GetBytes(Convert.ToUInt16(ApplicationID))
            idx += 1
            header(idx) = bItem
        Next

        idx = 6
        For Each bItem As Byte In BitConverter.GetBytes(Convert.ToUInt16(MessageType))
            idx += 1
            header(idx) = bItem
        Next

        Return header
    End Function

    ''' <summary>
    ''' Returns the 20-byte subheader: 2-byte message type, header flags and certain-fields bytes
    ''' (both 1), and a 4-byte message number. A 4-byte transaction ID of 0 and an 8-byte timestamp
    ''' at 12 follow. Receive reads incoming frames at these offsets plus 9, and each call uses up
    ''' one message number.
    ''' </summary>
    Private Shared Function KoneSubHeader1(ByVal MessageType As Integer) As Byte()
        Dim idx As Integer = 0
        Dim szData(19) As Byte ' Create the character byte array
        ' The implicit conversion throws an OverflowException for values outside 0 to 65535.
        Dim m_messagetype As UInt16 = MessageType
        Dim m_header_flags As Integer = 1
        Dim m_certain_fields As Integer = 1



        Dim msgnum As Integer = GetNextMsgNumber()
        Dim msgTransID As UInt32 = 0
        For Each bItem As Byte In BitConverter.GetBytes(m_messagetype)
            szData(idx) = bItem
            idx += 1
        Next

        szData(2) = Convert.ToByte(m_header_flags)
        szData(3) = Convert.ToByte(m_certain_fields)

        idx = 4
        For Each bItem As Byte In BitConverter.GetBytes(msgnum)
            szData(idx) = bItem
            idx += 1
        Next

        idx = 8
        For Each bItem As Byte In BitConverter.GetBytes(msgTransID)
            szData(idx) = bItem
            idx += 1
        Next
        idx = 12
        For Each bItem As Byte In BitConverter.GetBytes(SinceJanuary1601Stamp())
            szData(idx) = bItem
            idx += 1
        Next
        Return szData
    End Function

    ''' <summary>
    ''' Subtracts the local-time form of 1601-01-01 UTC from the current local time and returns the
    ''' difference in 100 ns ticks. Receive reads incoming stamps in the same unit from a 1601 UTC
    ''' base.
    ''' </summary>
    Private Shared Function SinceJanuary1601Stamp() As Long
        Dim StartDate As DateTime = DateTime.SpecifyKind(New DateTime(1601, 1, 1), DateTimeKind.Utc).ToLocalTime()

        ' now adjust by the difference between January 1601 
        Return Now.Subtract(StartDate).Ticks
    End Function

#End Region

#Region "Global Functions"
    ''' <summary>
    ''' Inserts one Alarm row for each person linked to the credential through PersonCredentials,
    ''' with type 2 and the same time in DateTime and DateTimeDone. An empty Credential_ID becomes
    ''' NULL, which matches no Credential row, so nothing is inserted. The same holds for a
    ''' credential linked to no person.
    ''' </summary>
    Private Shared Sub InsertTransaction(ByVal Credential_ID As Guid,
                                          ByVal Site_ID As Guid,
                                          ByVal Panel_ID As Guid,
                                          ByVal Dest_Floor As Integer,
                                          ByVal Floor_Name As String,
                                          ByVal Floor_ID As Guid,
                                          ByVal TransType As Integer,
                                          ByVal DeviceType As Integer,
                                          ByVal DT As Date,
                                          ByVal alarmstatus As String)
        Using dbconn As DbConnection = DAL.Common.GetNewConnection()
            Using dbComm As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Alarm (ID, Credential_Number, GivenName, Surname, Type, [DateTime], Status, DateTimeDone, Site_ID, " &
                                                        "Panel_ID, TransType, AccessType_ID, Credential_ID, Person_ID, Location, DeviceType, Device_Number) " &
                                                        "SELECT NewID(), Credential.Number, Person.GivenName, Person.Surname, 2, @DateTime, @Status, " &
                                                        "@DateTime, @Site_ID, @Panel_ID, " &
                                                        "@TransType,  @AccessType_ID, @Credential_ID, Person.ID, @Location, @DeviceType, @Device_Number FROM Credential WITH (NOLOCK) " &
                                                        "INNER JOIN PersonCredentials PC WITH (NOLOCK) ON PC.Credential_ID = Credential.ID " &
                                                        "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PC.Person_ID " &
                                                        "WHERE Credential.ID = @Credential_ID ", dbconn)
                ' Dates built in Receive are UTC already, and ToUniversalTime leaves them as they
                ' are. The formatted string drops fractions of a second.
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(DT.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DAL.DbDataType.NVarChar, 1, alarmstatus))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransType", DAL.DbDataType.Int, 4, TransType))
                ' An empty Floor_ID stores a NULL access type and an empty Floor_Name a NULL
                ' location, while Dest_Floor is stored as Device_Number.
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@AccessType_ID", DAL.DbDataType.UniqueIdentifier, 16, If(Floor_ID <> Guid.Empty, Floor_ID, DBNull.Value)))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DAL.DbDataType.UniqueIdentifier, 16, If(Credential_ID <> Guid.Empty, Credential_ID, DBNull.Value)))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DAL.DbDataType.Int, 4, Dest_Floor))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DAL.DbDataType.NVarChar, 60, If(Floor_Name = String.Empty, DBNull.Value, Floor_Name)))
                dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DeviceType", DAL.DbDataType.Int, 4, DeviceType))
                dbconn.Open()
                dbComm.ExecuteNonQuery()
                dbconn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Looks up the floor with the given number in the banks served by the panel's non-deleted ECUs
    ''' and returns its ID and name through the ByRef parameters. With an empty Panel_ID or no
    ''' match, both keep the values the caller passed. With several matches, the first row read
    ''' wins.
    ''' </summary>
    Private Shared Sub GetFloorInfo(ByRef Floor_ID As Guid,
                                         ByRef Floor_Name As String,
                                         ByVal Panel_ID As Guid,
                                         ByVal Dest_Floor As Integer)
        If Panel_ID <> Guid.Empty Then
            Using dbconn As DbConnection = DAL.Common.GetNewConnection()
                Using dbcmd As DbCommand = DAL.Common.GetNewCommand("SELECT [Floor].ID, [Floor].Name " &
                                                                    "FROM [Floor] WITH (NOLOCK) " &
                                                                    "INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = [Floor].ID " &
                                                                    "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = BankFloors.Bank_ID " &
                                                                    "INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = Bank.ID " &
                                                                    "WHERE ECU.Panel_ID = @Panel_ID AND [Floor].Number = @Floor_Number AND ECU.Deleted = 0 ", dbconn)
                    dbcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, Panel_ID))
                    dbcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DAL.DbDataType.Int, 4, Dest_Floor))
                    dbconn.Open()
                    Using result As DbDataReader = dbcmd.ExecuteReader()
                        If result.HasRows Then
                            result.Read()
                            Floor_ID = CType(result("ID"), Guid)
                            Floor_Name = CStr(result("Name"))
                        End If
                    End Using
                    dbconn.Close()
                End Using
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Turns each pair of hex digits, starting at even positions, into one byte: "0A1F" gives
    ''' &amp;H0A and &amp;H1F. An odd-length string makes the last Substring call throw.
    ''' </summary>
    Private Shared Function StringToByteArray(ByVal hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length) _
                        .Where(Function(x) x Mod 2 = 0) _
                        .Select(Function(x) Convert.ToByte(hex.Substring(x, 2), 16)) _
                        .ToArray()
    End Function

    ''' <summary>
    ''' Returns the site owning the most non-deleted type 13 panels on the given communication
    ''' server, or Guid.Empty when there are none. The early Return skips con.Close, but the Using
    ''' blocks still dispose the reader, command and connection.
    ''' </summary>
    Friend Shared Function GetSite_ID(ByVal ID As Guid) As Guid
        Dim Site_ID As Guid

        Dim sql As String
        sql = "SELECT TOP 1 Panel.Site_ID, COUNT(Panel.Site_ID) AS TotalCount FROM Panel INNER JOIN CommunicationServers ON CommunicationServers.ID = Panel.CommsLocation WHERE Panel.Type = 13 AND Panel.Deleted = 0 " &
            " AND CommunicationServers.ID = @ID " &
            "GROUP BY Panel.Site_ID ORDER BY TotalCount DESC"
        Using con As DbConnection = DAL.Common.GetNewConnection()
            Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, con)
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, ID))
                con.Open()
                Using dbResult As DbDataReader = cmd.ExecuteReader()
                    If dbResult.HasRows Then
                        dbResult.Read()
                        Site_ID = CType(dbResult("Site_ID"), Guid)
                        Return Site_ID
                    End If
                End Using
                con.Close()
            End Using
        End Using
        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Reads the non-deleted, network-connected type 13 panels on CommsObj's communication server
    ''' at sites that are neither suspended nor deleted, and maps each row to a Panel. Any exception
    ''' is swallowed, so the caller gets the panels added before it, possibly none.
    ''' </summary>
    Friend Shared Function GetAllKONEPanels(ByRef CommsObj As Comms) As List(Of Panel)
        Dim ReturnList As New List(Of Panel)

        Dim sql As String = "SELECT Panel.ID, Panel.Type, ECU.SubType, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, " &
                                        "Panel.CommsIPAddress, DeviceStatus.Status, DeviceStatus.CommsErrorCount, Panel.Name, Panel.RegionalTimeZone, " &
                                        "Panel.ExtendedMemory, Panel.FirmwareVersion, ECU.Kiosk, ECU.Floor_Number, " &
                                        "Site.ID AS Site_ID, Site.CustomID, Site.Name AS Site_Name, Panel.Number " &
                                        "FROM Panel WITH (NOLOCK) " &
                                        "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " &
                                        "INNER JOIN CommunicationServers WITH (NOLOCK) ON CommunicationServers.ID = Panel.CommsLocation " &
                                        "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                        "INNER JOIN ECU ON ECU.Panel_ID = Panel.ID " &
                                        "WHERE Panel.Deleted = 0 AND Panel.CommsType = 1 AND Site.PollingSuspended = 0 AND Site.Deleted = 0 AND Panel.Type = 13 AND Panel.CommsLocation = @ID "

        Try
            Using con As DbConnection = DAL.Common.GetNewConnection()
                Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, con)
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                    con.Open()
                    Using result As DbDataReader = cmd.ExecuteReader()
                        If result.HasRows Then
                            While result.Read()
                                Dim p As New Panel(CommsObj)
                                ' TransactionLength follows the server's 17-byte mode: 29 in that
                                ' mode, otherwise 33.
                                p.TransactionLength = If(CommsObj.In17ByteMode, 29, 33)
                                p.ID = CType(result("ID"), Guid)
                                p.Name = CType(result("Name"), String)
                                p.Site_ID = CType(result("Site_ID"), Guid)
                                If Not IsDBNull(result("CustomID")) Then p.SiteCustomID = CType(result("CustomID"), String)
                                p.SiteName = CType(result("Site_Name"), String)
                                p.TimeZone = CType(result("RegionalTimeZone"), String)
                                p.Type = CType(result("Type"), Enums.PanelType)
                                p.SubType = CType(result("SubType"), Integer)
                                p.Serial = CType(result("SerialNumber"), String)
                                p.Status = CInt(result("Status"))
                                p.Password = CType(result("Password"), String)
                                p.ExtendedMemory = CType(result("ExtendedMemory"), Boolean)
                                p.Number = CInt(result("Number"))

                                If Not IsDBNull(result("FirmwareVersion")) AndAlso IsNumeric(result("FirmwareVersion")) Then
                                    p.FirmwareVersion = CType(result("FirmwareVersion"), Decimal)
                                Else
                                    p.FirmwareVersion = 0.0
                                End If

                                If Not IsDBNull(result("OldPassword")) Then
                                    p.OldPass = CType(result("OldPassword"), String)
                                Else
                                    p.OldPass = CType(result("Password"), String)
                                End If

                                If Not IsDBNull(result("CommsErrorCount")) Then
                                    p.ErrorCount = CType(result("CommsErrorCount"), Integer)
                                Else
                                    p.ErrorCount = 0
                                End If

                                If Not IsDBNull(result("CommsBaudRate")) Then
                                    ' Only 0 and 1 are mapped; any other value leaves PortSpeed
                                    ' unset here.
                                    Select Case result("CommsBaudRate")
                                        Case 0
                                            p.PortSpeed = 0
                                        Case 1

                                            p.PortSpeed = 1
                                    End Select
                                Else
                                    p.PortSpeed = 0
                                End If

                                p.ConnectionType = Enums.ConnectionType.NIC
                                p.Port = CType(result("CommsPort"), Integer)
                                If Not IsDBNull(result("CommsIPAddress")) Then
                                    p.IP = CType(result("CommsIPAddress"), String)
                                Else
                                    p.IP = String.Empty
                                End If
                                ' SubType 1 reads both kiosk and floor, SubType 2 only the kiosk,
                                ' and other subtypes neither. This matches the fields the frame
                                ' builders use.
                                Select Case p.SubType
                                    Case 1
                                        p.Kiosk = CType(result("Kiosk"), Integer)
                                        p.Floor_Number = CType(result("Floor_Number"), Integer)
                                    Case 2
                                        p.Kiosk = CType(result("Kiosk"), Integer)
                                End Select

                                ReturnList.Add(p)
                            End While
                        End If
                    End Using
                    con.Close()
                End Using
            End Using
        Catch ex As Exception


        End Try

        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns the largest floor count of any non-deleted bank at the site that has at least one
    ''' non-deleted type 13 panel. An aggregate without GROUP BY always returns one row, which holds
    ''' NULL when there is no such bank; 40 is returned then, and for an empty Site_ID.
    ''' </summary>
    Private Shared Function GetSiteBankMaxFloorsUsed(ByRef Site_ID As Guid) As UInt16

        If Not Site_ID = Guid.Empty Then

            Using dbconn As DbConnection = DAL.Common.GetNewConnection()
                Using dbcmd As DbCommand = DAL.Common.GetNewCommand("SELECT MAX(TotalFloors) MaxBanks FROM ( " &
                                "SELECT Bank.ID, COUNT(BankFloors.Floor_ID) AS TotalFloors FROM Bank WITH (NOLOCK) " &
                                "INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Bank_ID = Bank.ID " &
                                  "INNER JOIN (SELECT ECU.Bank_ID FROM ECU WITH (NOLOCK) " &
                                  "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ECU.Panel_ID WHERE Panel.Deleted = 0 AND Panel.Type = 13 AND Panel.Site_ID = @Site_ID GROUP BY ECU.Bank_ID) AS KONEBanks ON KONEBanks.Bank_ID = Bank.ID " &
                                "WHERE Bank.Site_ID = @Site_ID AND Bank.Deleted = 0 " &
                                "GROUP BY Bank.ID) AS BankFloorCount", dbconn)


                    dbcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, Site_ID))
                    dbconn.Open()
                    Using result As DbDataReader = dbcmd.ExecuteReader()
                        If result.HasRows Then
                            result.Read()
                            If Not IsDBNull(result("MaxBanks")) Then
                                ' The count is narrowed to UInt16 and sizes the Global_Mask body,
                                ' for example 12 floors give 52 bytes.
                                Dim TotalBanks As UInt16 = CType(result("MaxBanks"), UInt16)
                                Return TotalBanks
                            End If
                        End If
                    End Using
                    dbconn.Close()
                End Using
            End Using

        End If
        Return 40 'Just to cover everything
    End Function

#End Region

End Class
