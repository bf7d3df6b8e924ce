' Formats one access event into a comma-separated line and sends it as a UDP datagram, appends it
' to a text file, or both, according to settings stored for one communication server. The
' constructor loads that server's file path and UDP endpoints, then the set of used output
' columns. Send reads those fields to decide which outputs run and in what order the fields
' appear. Each output has its own Try block, so a failure in one is logged and the other is still
' attempted.
Imports JallaTra.Enums
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Friend Class OutputModule

#Region "Variables"

    Private _columns As List(Of OutputModuleColumn)
    Private _outputFilePath As String
    Private _udpRemoteHost As String
    ''' <summary>
    ''' -1 means the port is not configured, and UDPOutput treats it as disabled; it stays -1 when
    ''' the stored value is null, non-numeric or the server row is missing.
    ''' </summary>
    Private _udpRemotePort As Integer = -1
    Private _udpLocalIPAddress As String
    Private _udpLocalPort As Integer = -1

#End Region

#Region "Properties and Constructors"

    ''' <summary>
    ''' Settings are read from the database during construction with no error handling, so a query
    ''' or connection failure propagates out of New.
    ''' </summary>
    Public Sub New(ByVal commsID As Guid)
        Me.GetSettings(commsID)
    End Sub

    Public ReadOnly Property Columns() As List(Of OutputModuleColumn)
        Get
            ' The list is created on first access, so GetSettings can add columns through this
            ' property without any earlier setup.
            If _columns Is Nothing Then
                Me._columns = New List(Of OutputModuleColumn)
            End If

            Return Me._columns
        End Get
    End Property

    Public ReadOnly Property OutputFilePath() As String
        Get
            Return Me._outputFilePath
        End Get
    End Property

    Public ReadOnly Property UDPOutput() As Boolean
        Get
            ' UDP is on only when all four values are set; for example, a remote host and port
            ' with a local port of -1 gives False, and Send skips UDP entirely.
            Return Not String.IsNullOrWhiteSpace(Me.UDPRemoteHost) AndAlso Me.UDPRemotePort <> -1 AndAlso Not String.IsNullOrWhiteSpace(Me.UDPLocalIPAddress) AndAlso Me.UDPLocalPort <> -1
        End Get
    End Property

    Public ReadOnly Property UDPRemoteHost() As String
        Get
            Return Me._udpRemoteHost
        End Get
    End Property

    Public ReadOnly Property UDPRemotePort() As Integer
        Get
            Return Me._udpRemotePort
        End Get
    End Property

    Public ReadOnly Property UDPLocalIPAddress() As String
        Get
            Return Me._udpLocalIPAddress
        End Get
    End Property

    Public ReadOnly Property UDPLocalPort() As Integer
        Get
            Return Me._udpLocalPort
        End Get
    End Property

#End Region

#Region "Private Subs and Functions"

    Private Sub GetSettings(ByVal commsID As Guid)
        Using cn As DbConnection = DAL.Common.GetNewConnection
            ' Only the first matching row is read; if no row has this ID, the path and hosts stay
            ' Nothing and the ports stay -1, so Send does nothing.
            Using cm As DbCommand = DAL.Common.GetNewCommand("SELECT OutputFilePath, UDPRemoteHost, UDPRemotePort, UDPLocalHost, UDPLocalPort FROM CommunicationServers WHERE ID = @ID", cn)
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, commsID))
                cn.Open()

                Using reader As DbDataReader = cm.ExecuteReader
                    If reader.HasRows Then
                        reader.Read()

                        ' ToString on a DBNull gives an empty string, so a null column reads as
                        ' empty and counts as not configured under IsNullOrWhiteSpace.
                        Me._outputFilePath = reader("OutputFilePath").ToString

                        Me._udpRemoteHost = reader("UDPRemoteHost").ToString

                        ' IsNumeric lets through values such as 12.5 that Integer.TryParse
                        ' rejects, and a failed TryParse stores 0 rather than leaving -1.
                        If Not IsDBNull(reader("UDPRemotePort")) AndAlso IsNumeric(reader("UDPRemotePort")) Then
                            Integer.TryParse(CStr(reader("UDPRemotePort")), Me._udpRemotePort)
                        End If

                        Me._udpLocalIPAddress = reader("UDPLocalHost").ToString

                        If Not IsDBNull(reader("UDPLocalPort")) AndAlso IsNumeric(reader("UDPLocalPort")) Then
                            Integer.TryParse(CStr(reader("UDPLocalPort")), Me._udpLocalPort)
                        End If
                    End If
                End Using

                cn.Close()
            End Using
        End Using

        Using cn As DbConnection = DAL.Common.GetNewConnection
            ' This query does not filter by commsID, so every instance loads the same set of used
            ' columns.
            Using cm As DbCommand = DAL.Common.GetNewCommand("SELECT * FROM [OutputModuleColumn] WHERE [Used] = 1", cn)
                cn.Open()

                Using reader As DbDataReader = cm.ExecuteReader
                    If reader.HasRows Then
                        Do While reader.Read

                            ' Only the first row read for each Type is kept, and later rows with
                            ' the same Type are ignored.
                            If Me.Columns.FirstOrDefault(Function(x) x.OutputModuleType = reader("Type")) Is Nothing Then
                                ' Used is always True here because the query only returns rows
                                ' where Used = 1.
                                Me.Columns.Add(New OutputModuleColumn With {.OutputModuleType = CType(CInt(reader("Type")), OutputModuleTypes), .Used = CBool(reader("Used")), .Position = CInt(reader("Position"))})
                            End If

                        Loop
                    End If
                End Using

                cn.Close()
            End Using
        End Using

    End Sub

    Public Sub Send(ByVal transType As Integer, ByVal timeStamp As DateTime, ByVal deviceNumber As Integer, ByVal deviceName As String, ByVal devieID As Guid, ByVal panelID As Guid, ByVal panelName As String, ByVal siteID As Guid, ByVal siteCustomID As String, ByVal siteName As String, _
                   ByVal credentialID As Guid, ByVal credentialNumber As String, ByVal personID As Guid, ByVal personCustomID As String, ByVal givenName As String, ByVal surname As String, ByVal email As String)

        ' All formatting is skipped when neither output is configured.
        If Me.UDPOutput OrElse Not String.IsNullOrWhiteSpace(Me.OutputFilePath) Then

            Dim results As New List(Of String)

            'Add each set column to the string array
            For Each item In (From c In Me.Columns Order By c.Position)
                ' Columns are written in ascending Position order; for example, TimeStamp at
                ' position 1 and Surname at 2 produce "timestamp,surname". Equal positions keep
                ' their load order because LINQ's Order By is stable, and a type with no Case adds
                ' no field.
                Select Case item.OutputModuleType
                    Case OutputModuleTypes.TransactionType
                        results.Add(CStr(transType))
                    Case OutputModuleTypes.TimeStamp
                        ' A colon separates seconds from milliseconds, as in 13:05:09:042, rather
                        ' than a dot.
                        results.Add(Format(timeStamp, "yyyy-MM-dd HH:mm:ss:fff"))
                    Case OutputModuleTypes.DeviceID
                        results.Add(devieID.ToString)
                    Case OutputModuleTypes.DeviceNumber
                        results.Add(CStr(deviceNumber))
                    Case OutputModuleTypes.DeviceName
                        ' Text values are added unescaped, so a comma inside one becomes an extra
                        ' field when the line is split on commas. String.Join writes a Nothing
                        ' value as an empty field.
                        results.Add(deviceName)
                    Case OutputModuleTypes.PanelID
                        results.Add(panelID.ToString)
                    Case OutputModuleTypes.PanelName
                        results.Add(panelName)
                    Case OutputModuleTypes.SiteID
                        results.Add(siteID.ToString)
                    Case OutputModuleTypes.SiteCustomID
                        results.Add(siteCustomID)
                    Case OutputModuleTypes.SiteName
                        results.Add(siteName)
                    Case OutputModuleTypes.CredentialID
                        results.Add(credentialID.ToString)
                    Case OutputModuleTypes.CredentialNumber
                        results.Add(credentialNumber)
                    Case OutputModuleTypes.PersonID
                        results.Add(personID.ToString)
                    Case OutputModuleTypes.PersonCustomID
                        results.Add(personCustomID)
                    Case OutputModuleTypes.GivenName
                        results.Add(givenName)
                    Case OutputModuleTypes.Surname
                        results.Add(surname)
                    Case OutputModuleTypes.Email
                        results.Add(email)
                End Select
            Next

            Try
                ' A new client is bound to the local endpoint on every call and disposed after one
                ' datagram. IPAddress.Parse needs a literal address, binding fails if the local
                ' port is in use, and ASCII encoding turns non-ASCII characters into '?'. Any of
                ' these errors lands in the Catch.
                If Me.UDPOutput Then
                    ' Create a new endpoint object with the local IP and local port
                    Dim endPoint As New IPEndPoint(IPAddress.Parse(Me.UDPLocalIPAddress), Me.UDPLocalPort)

                    ' Create a new UDP client based on the endpoint
                    Using udpClient As UdpClient = New UdpClient(endPoint)
                        ' Get the bytes we're going to send
                        Dim data As Byte() = Encoding.ASCII.GetBytes(String.Join(",", results))

                        ' send the data to the specified remote host and remote port
                        udpClient.Send(data, data.Length, Me.UDPRemoteHost, Me.UDPRemotePort)
                    End Using
                End If
            Catch ex As Exception
                ' The error is logged and not rethrown, so the file output below still runs.
                ErrorManagement.LogError($"UDP Error{Environment.NewLine}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
            End Try

            Try

                If Not String.IsNullOrWhiteSpace(Me.OutputFilePath) Then
                    ' True opens the file in append mode, and it is reopened and closed for each
                    ' event, adding one line per call.
                    Using writer As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Me.OutputFilePath, True)
                        writer.WriteLine(String.Join(",", results))
                    End Using
                End If
            Catch ex As Exception
                ErrorManagement.LogError($"Output File Path Error{Environment.NewLine}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
            End Try

        End If

    End Sub

#End Region

End Class

''' <summary>
''' Holds one output column definition; Send uses Position to order the fields and OutputModuleType
''' to choose which value to write.
''' </summary>
Friend Class OutputModuleColumn
    Property OutputModuleType As OutputModuleTypes
    Property Used As Boolean
    Property Position As Integer
End Class
