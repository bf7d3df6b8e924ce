' Handles elevator packets for destination dispatch. CreateElevatorAck answers a packet by echoing
' its ID in an acknowledgement. ProcessSelectedDestination turns a dispatch event into an Alarm
' row through four database steps in a fixed order, each using values from the steps before it.
' The panel found by the event's kiosk, landing, group and side numbers supplies the site and
' panel IDs; the site and user number give the credential; the panel and destination landing give
' the floor; and all of these feed the insert. Each step opens and closes its own connection.
Imports System.Data.Common
Imports System.Runtime.InteropServices


Public Class TKE

    ''' <summary>
    ''' The packet ID is read from the first four bytes of data in the machine's byte order, so data
    ''' must hold at least four bytes. Response keeps its default of 0, and XSerialize returns the
    ''' 6-byte header followed by that one byte.
    ''' </summary>
    Public Shared Function CreateElevatorAck(data As Byte()) As Byte()
        Dim cmnd As New TKEACKCommand() With {.PacketID = BitConverter.ToInt32(data, 0)}

        Return cmnd.XSerialize()
    End Function

    ''' <summary>
    ''' A missing panel or credential ends the method without writing anything. A missing
    ''' destination floor does not, and the alarm is still written with a null floor and location.
    ''' Any exception is caught here and logged only when Debug is set.
    ''' </summary>
    Public Shared Sub ProcessSelectedDestination(data As Byte())

        Dim cmnd As TKEDispatchEventCommand
        Dim esUserid As Guid
        Dim esSiteID As Guid
        Dim esPanelID As Guid
        Dim esPanelNumber As Integer
        Dim destinationFloorID As Guid
        Dim destinationFloorName As String

        Try
            cmnd = New TKEDispatchEventCommand(data)

            ' The first row matching all four event numbers on a non-deleted panel of type 14
            ' gives the site, panel ID and panel number. With no row, the event is dropped.
            Using conn As DbConnection = DAL.Common.GetNewConnection, comm As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Panel.ID AS Panel_ID, Panel.Site_ID, Panel.Number " &
                                                                        "FROM Panel WITH (NOLOCK) " &
                                                                        "INNER JOIN ECU WITH (NOLOCK) ON ECU.Panel_ID = Panel.ID " &
                                                                        "WHERE ECU.Kiosk = @Kiosk AND ECU.Floor_Number = @Floor_Number AND ECU.GroupNumber = @GroupNumber AND ECU.Sides = @Sides AND Panel.Type = 14 AND Panel.Deleted = 0 ",
                                                                        conn)

                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Kiosk", DAL.DbDataType.Int, 4, cmnd.ObjectNumber))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DAL.DbDataType.Int, 4, cmnd.LandingNumber))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@GroupNumber", DAL.DbDataType.Int, 4, cmnd.GroupNumber))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Sides", DAL.DbDataType.Int, 4, cmnd.SideFlags))
                conn.Open()
                Using dr As DbDataReader = comm.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        esSiteID = dr("Site_ID")
                        esPanelID = dr("Panel_ID")
                        esPanelNumber = dr("Number")
                    Else
                        ' Exit Sub inside the Using blocks still disposes the reader, command and
                        ' connection.
                        Exit Sub
                    End If
                End Using
                conn.Close()
            End Using

            ' The event's UserID is matched as a credential number within the site found above.
            ' With no match, the event is dropped.
            Using conn As DbConnection = DAL.Common.GetNewConnection, comm As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Credential_ID " &
                                                                        "FROM [CredentialSettingsBySite] WITH (NOLOCK) " &
                                                                        "WHERE Site_ID = @Site_ID AND CredentialNumber = @User_Number ",
                                                                        conn)

                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, esSiteID))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@User_Number", DAL.DbDataType.Int, 4, cmnd.UserID))
                conn.Open()
                Using dr As DbDataReader = comm.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        esUserid = dr("Credential_ID")
                    Else
                        Exit Sub
                    End If
                End Using
                conn.Close()

            End Using

            ' Matches the destination landing against floors of any bank linked to a non-deleted
            ' ECU of this panel. Only the first row is read; with none, destinationFloorID stays
            ' Guid.Empty and destinationFloorName stays Nothing.
            Using conn As DbConnection = DAL.Common.GetNewConnection, comm As DbCommand = DAL.Common.GetNewCommand("SELECT [Floor].ID, [Floor].Name " &
                                                                        "FROM [Floor] WITH (NOLOCK) " &
                                                                        "INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = [Floor].ID " &
                                                                        "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = BankFloors.Bank_ID " &
                                                                        "INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = Bank.ID " &
                                                                        "WHERE ECU.Panel_ID = @Panel_ID AND [Floor].Number = @Floor_Number AND ECU.Deleted = 0 ",
                                                                        conn)

                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, esPanelID))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DAL.DbDataType.Int, 4, cmnd.DestinationLanding))
                conn.Open()
                Using dr As DbDataReader = comm.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        destinationFloorID = dr("ID")
                        destinationFloorName = dr("Name")
                    End If
                End Using
                conn.Close()
            End Using

            ' INSERT ... SELECT writes one row per person linked to the credential through
            ' PersonCredentials, copying the credential number and the person's names. A
            ' credential with no linked person inserts nothing.
            Using conn As DbConnection = DAL.Common.GetNewConnection, comm As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Alarm (ID, Credential_Number, GivenName, Surname, Type, [DateTime], Status, DateTimeDone, Site_ID, Panel_ID, TransType, AccessType_ID, Credential_ID, Person_ID, Location, DeviceType, Device_Number) " &
                                                                        "SELECT NewID(), Credential.Number, Person.GivenName, Person.Surname, " &
                                                                        "2, @DateTime, @Status, @DateTime, @Site_ID, @Panel_ID, @TransType,  @AccessType_ID, @Credential_ID, Person.ID, @Location, @DeviceType, @Device_Number " &
                                                                        "FROM Credential WITH (NOLOCK) " &
                                                                        "INNER JOIN PersonCredentials PC WITH (NOLOCK) ON PC.Credential_ID = Credential.ID " &
                                                                        "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PC.Person_ID " &
                                                                        "WHERE Credential.ID = @Credential_ID ",
                                                                        conn)
                ' The UTC time, formatted to whole seconds, is bound once and used for both
                ' DateTime and DateTimeDone, so the two columns get the same value.
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DAL.DbDataType.NVarChar, 1, "C"))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DAL.DbDataType.UniqueIdentifier, 16, esSiteID))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DAL.DbDataType.UniqueIdentifier, 16, esPanelID))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransType", DAL.DbDataType.Int, 4, 200))
                ' Guid.Empty becomes DBNull, so an unmatched floor stores a null AccessType_ID. A
                ' null @Credential_ID would also make the WHERE clause match no rows.
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@AccessType_ID", DAL.DbDataType.UniqueIdentifier, 16, If(Not Equals(destinationFloorID, Guid.Empty), destinationFloorID, DBNull.Value)))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DAL.DbDataType.UniqueIdentifier, 16, If(Not Equals(esUserid, Guid.Empty), esUserid, DBNull.Value)))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DAL.DbDataType.Int, 4, cmnd.DestinationLanding))
                ' In Visual Basic a Nothing string compares equal to String.Empty, so the Nothing
                ' left by an unmatched floor lookup also becomes DBNull.
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DAL.DbDataType.NVarChar, 60, If(destinationFloorName = String.Empty, DBNull.Value, destinationFloorName)))
                comm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DeviceType", DAL.DbDataType.Int, 4, 12))
                conn.Open()
                comm.ExecuteNonQuery()
                conn.Close()
            End Using

        Catch ex As Exception
            ' With Debug off, the exception is dropped without any record.
            If Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Returns Nothing, so callers receive no packet bytes and must allow for a null array.
    ''' </summary>
    Public Shared Function CreateESConfiguration() As Byte()

        Return Nothing

    End Function

    ''' <summary>
    ''' Like CreateESConfiguration, this returns Nothing rather than a byte array.
    ''' </summary>
    Public Shared Function CreateCardSwip() As Byte()

        Return Nothing

    End Function

End Class
