' Reads settings for a communication server from the database and hands most of them back through
' ByRef parameters that the caller passes in to be filled. Each method opens its own connection
' from DAL.Common, runs one parameterized query, mostly keyed by the server ID, and reads at most
' one row. CheckIfCommsExists resolves a server ID for this machine by matching its name and IPv4
' addresses. Several methods catch every exception and fall back to False or an empty value
' instead of throwing.
Imports System.Data.Common
Imports System.Net
Imports System.Net.Sockets

Friend Class CommsSettings

	''' <summary>
	''' Outputs are reset to False, 0 and False before the query, so a missing ApplicationSettings
	''' row leaves those defaults. The function returns True whenever no exception is raised.
	''' </summary>
	Public Shared Function AppSettings(ByRef In17ByteMode As Boolean, ByRef AutoDeleteOnExpiryType As Integer, ByRef autoDisablePanels As Boolean) As Boolean

		In17ByteMode = False
		AutoDeleteOnExpiryType = 0
		autoDisablePanels = False

		Using cn As DbConnection = DAL.Common.GetNewConnection
			Using cm As DbCommand = DAL.Common.GetNewCommand("Select Top 1 SymelorMode, AutoDeleteOnExpiry, AutoDisablePanels FROM ApplicationSettings", cn)
				cn.Open()
				Using rdr As DbDataReader = cm.ExecuteReader
					If rdr.HasRows Then
						rdr.Read()
						In17ByteMode = CBool(rdr("SymelorMode"))
						AutoDeleteOnExpiryType = CInt(rdr("AutoDeleteOnExpiry"))
						autoDisablePanels = CBool(rdr("AutoDisablePanels"))
					End If
				End Using
				cn.Close()
			End Using
		End Using
		Return True
	End Function

	''' <summary>
	''' Outputs are assigned only when a row matches, so otherwise the caller's incoming values stay
	''' and UDPOutput is computed from them. ToString on a DBNull column gives an empty string.
	''' </summary>
	Public Shared Sub SetFileAndUDPOutput(ID As Guid, ByRef Valviviooutputfile As String, ByRef UDPRemoteHost As String, ByRef UDPRemotePort As String, ByRef UDPLocalIPAddress As String, ByRef UDPLocalPort As String, ByRef UDPOutput As Boolean)
		Using cn As DbConnection = DAL.Common.GetNewConnection
			Using cm As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 OutputFilePath, UDPRemoteHost, UDPRemotePort, UDPLocalHost, UDPLocalPort FROM CommunicationServers WHERE ID = @ID", cn)
				cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, ID))
				cn.Open()
				Using rdr As DbDataReader = cm.ExecuteReader

					If rdr.HasRows Then
						rdr.Read()
						Valviviooutputfile = rdr("OutputFilePath").ToString
						UDPRemoteHost = rdr("UDPRemoteHost").ToString
						UDPRemotePort = rdr("UDPRemotePort").ToString
						UDPLocalIPAddress = rdr("UDPLocalHost").ToString
						UDPLocalPort = rdr("UDPLocalPort").ToString

					End If
				End Using
				cn.Close()
			End Using
		End Using

		' UDP output is enabled only when all four UDP values are non-blank, and the file path
		' plays no part. For example, a row with the remote host and port set but an empty local
		' port gives False.
		If Not String.IsNullOrWhiteSpace(UDPRemoteHost) AndAlso Not String.IsNullOrWhiteSpace(UDPRemotePort) AndAlso Not String.IsNullOrWhiteSpace(UDPLocalIPAddress) AndAlso Not String.IsNullOrWhiteSpace(UDPLocalPort) Then
			UDPOutput = True
		Else
			UDPOutput = False
		End If

	End Sub
	Public Shared Sub GetKONEConnectionSettings(ID As Guid, IsPrimary As Boolean, ByRef host As String, ByRef port As String)
		' Only one of two fixed column lists is spliced into the SQL, so no caller text enters it;
		' the ID still goes in as a parameter.
		Dim sqlCommand As String = $"SELECT TOP 1 {If(IsPrimary, "KONEPrimaryHost, KONEPrimaryPort ", "KONEBackupHost, KONEBackupPort ")} FROM CommunicationServers WHERE ID = @ID"
		Using cn As DbConnection = DAL.Common.GetNewConnection
			Using cm As DbCommand = DAL.Common.GetNewCommand(sqlCommand, cn)
				cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, ID))
				cn.Open()
				Using rdr As DbDataReader = cm.ExecuteReader
					If rdr.HasRows Then
						rdr.Read()
						' This must read the same pair that was selected above, because the other
						' pair is not in the result set. If no row matches, host and port stay
						' unchanged.
						If IsPrimary Then
							host = rdr("KONEPrimaryHost").ToString
							port = rdr("KONEPrimaryPort").ToString
						Else
							host = rdr("KONEBackupHost").ToString
							port = rdr("KONEBackupPort").ToString
						End If
					End If
				End Using
				cn.Close()
			End Using
		End Using
	End Sub
	''' <summary>
	''' Returns True only when all four primary and backup host and port columns are present and
	''' non-blank; a missing value, no row or any exception gives False.
	''' </summary>
	Public Shared Function IsSetupForKONE(ID As Guid) As Boolean
		Try
			Using cn As DbConnection = DAL.Common.GetNewConnection
				Using cm As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 KONEPrimaryHost, KONEPrimaryPort, KONEBackupHost, KONEBackupPort FROM CommunicationServers WHERE ID = @ID ", cn)
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, ID))
					cn.Open()
					Using rdr As DbDataReader = cm.ExecuteReader
						If rdr.HasRows Then
							rdr.Read()
							' The DBNull test comes first so that AndAlso stops before the
							' blank-string test sees a database null.
							If Not IsDBNull(rdr("KONEPrimaryHost")) AndAlso Not String.IsNullOrWhiteSpace(rdr("KONEPrimaryHost")) AndAlso
										Not IsDBNull(rdr("KONEPrimaryPort")) AndAlso Not String.IsNullOrWhiteSpace(rdr("KONEPrimaryPort")) AndAlso
										Not IsDBNull(rdr("KONEBackupHost")) AndAlso Not String.IsNullOrWhiteSpace(rdr("KONEBackupHost")) AndAlso
										Not IsDBNull(rdr("KONEBackupPort")) AndAlso Not String.IsNullOrWhiteSpace(rdr("KONEBackupPort")) Then
								Return True
							End If
						End If
					End Using
					cn.Close()
				End Using
			End Using
		Catch ex As Exception

		End Try
		Return False
	End Function
	''' <summary>
	''' Returns the stored host text, or String.Empty when there is no row, the column is null or
	''' the query throws.
	''' </summary>
	Public Shared Function GetTKEServerIP(ID As Guid) As String
		Try
			Using cn As DbConnection = DAL.Common.GetNewConnection
				Using cm As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 thyssenkruppHost FROM CommunicationServers WHERE ID = @ID", cn)
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, ID))
					cn.Open()
					Using rdr As DbDataReader = cm.ExecuteReader
						If rdr.HasRows Then
							rdr.Read()
							If Not IsDBNull(rdr("thyssenkruppHost")) Then
								Return rdr("thyssenkruppHost")
							End If
						End If
					End Using
					cn.Close()
				End Using
			End Using
		Catch ex As Exception

		End Try
		Return String.Empty
	End Function
    Public Shared Function CheckIfCommsExists() As Guid

        ' {0} is replaced by the list of name parameters before execution. SELECT @ID always
        ' yields one row, which holds NULL when no name matches.
        Dim sqlCommand As String = "DECLARE @ID uniqueidentifier; SET @ID = (SELECT TOP 1 ID FROM CommunicationServers WHERE Name IN ({0})); SELECT @ID AS ID "

        Using cn As DbConnection = DAL.Common.GetNewConnection
            Using cm As DbCommand = DAL.Common.GetNewCommand(sqlCommand, cn)
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@MachineName", DAL.DbDataType.NVarChar, -1, Environment.MachineName))
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name0", DAL.DbDataType.NVarChar, -1, Environment.MachineName))

                Dim parameterList As New List(Of String)
                ' @Name0 carries the machine name, and address parameters are numbered from the
                ' list count. A host with two IPv4 addresses therefore adds @Name1 and @Name2,
                ' giving IN (@Name0,@Name1,@Name2).
                parameterList.Add("@Name0")

                'We say this because there maybe be more than one ip address for a machine
                Try
                    Dim machineIPAddress As List(Of String) = Dns.GetHostEntry(Environment.MachineName).AddressList.Where(Function(x) x.AddressFamily = AddressFamily.InterNetwork).Select(Function(x) x.ToString).ToList
                    For Each address As IPAddress In Dns.GetHostEntry(Environment.MachineName).AddressList.Where(Function(x) x.AddressFamily = AddressFamily.InterNetwork)
                        Dim paramName As String = $"@Name{parameterList.Count}"
                        parameterList.Add(paramName)
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue(paramName, DAL.DbDataType.NVarChar, -1, address.ToString))
                    Next
                Catch ex As Exception
                    ' A failed DNS lookup is only logged, so the query still runs and matches on
                    ' the machine name alone.
                    Console.WriteLine(ex.ToString)
                End Try
                ' CommandText is rebuilt only after every name parameter is known, because the
                ' text given to GetNewCommand still holds the placeholder.
                cm.CommandText = String.Format(sqlCommand, String.Join(",", parameterList))
                cn.Open()
                Using rdr As DbDataReader = cm.ExecuteReader
                    If rdr.HasRows Then
                        rdr.Read()
                        ' This check keeps the NULL from an unmatched lookup away from the Guid
                        ' cast, so the function falls through to Guid.Empty.
                        If Not IsDBNull(rdr("ID")) Then
                            Return CType(rdr("ID"), Guid)
                        End If
                    End If
                End Using
                cn.Close()
            End Using
        End Using
        Return Guid.Empty
    End Function
    ''' <summary>
    ''' Deletes packages with status 20 that completed more than five minutes ago in UTC or have no
    ''' completion time. A failure is written to the console instead of being thrown.
    ''' </summary>
    Public Shared Sub DeleteFailedServerPackages()
		Try

			Using cn As DbConnection = DAL.Common.GetNewConnection()
				Using cm As DbCommand = DAL.Common.GetNewCommand("DELETE FROM ServerPackage WHERE Status = 20 AND (DateCompleted < @DateTime OR DateCompleted IS NULL) ", cn)
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DAL.DbDataType.DateTime, 8, DateTime.UtcNow.AddMinutes(-5)))
					cn.Open()
					cm.ExecuteNonQuery()
					cn.Close()
				End Using
			End Using
		Catch ex As Exception
			Console.WriteLine("Failed to Delete FailedServerPackages")
		End Try

	End Sub
	''' <summary>
	''' Outputs are assigned only when a row exists, and the query has no TOP, so only the first row
	''' is read.
	''' </summary>
	Public Shared Sub EncryptionSettings(CommsID As Guid, ByRef ListenPort As Integer, ByRef DefaultKeyLength As Integer, ByRef DefaultKey As String)
		Using cn As DbConnection = DAL.Common.GetNewConnection()
			Using cm As DbCommand = DAL.Common.GetNewCommand("SELECT ListenPort, EncryptionLength, EncryptionKey FROM CommunicationServers WHERE ID = @ID", cn)
				cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, CommsID))

				cn.Open()

				Using rdr As DbDataReader = cm.ExecuteReader
					If rdr.HasRows Then
						rdr.Read()
						ListenPort = rdr("ListenPort")
						DefaultKeyLength = rdr("EncryptionLength")
						' A null key column is replaced by a 64-character default string.
						DefaultKey = If(IsDBNull(rdr("EncryptionKey")), (New String(ChrW("0"), 64)), rdr("EncryptionKey"))

					End If
				End Using

				cn.Close()
			End Using
		End Using

	End Sub
	Public Shared Function IsDGA() As Boolean
		Return False

	End Function
End Class
