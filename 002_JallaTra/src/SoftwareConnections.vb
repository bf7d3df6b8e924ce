' Records this application's presence on the current machine in SoftwareConnections, keyed by a
' fixed principal ID, the machine name and the application title. On login, one connection checks
' for an existing row and a second connection then updates it or inserts a new one; on logout, the
' row is deleted.
Imports System.Data.Common
Public Class SoftwareConnections
	Public Shared Sub UpdateConnectionStatus(loggingIn As Boolean, Optional OnStart As Boolean = False)

		Dim sqlCmd As String = Nothing

		If loggingIn Then

			Dim rowExists As Boolean = False
			Using cn As DbConnection = DAL.Common.GetNewConnection
				Using cm As DbCommand = DAL.Common.GetNewCommand("SELECT Count(*) AS RCount FROM SoftwareConnections WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND MachineName = @MachineName AND SoftwareName = @SoftwareName ", cn)
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@MachineName", DAL.DbDataType.NVarChar, -1, Environment.MachineName))
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@SoftwareName", DAL.DbDataType.NVarChar, -1, My.Application.Info.Title.ToString()))
					cn.Open()
					Using rdr As DbDataReader = cm.ExecuteReader
						If rdr.HasRows Then
							While rdr.Read
								' Only the count matters, so any count above zero marks the row as
								' existing.
								If rdr("RCount") > 0 Then
									rowExists = True
								End If
							End While
						End If
					End Using
					cn.Close()
				End Using
			End Using

			If rowExists Then

				' A start-up update also refreshes LastLogIn and the stored version, while other
				' updates move only LastSeen.
				If OnStart Then
					sqlCmd = "UPDATE SoftwareConnections SET LastSeen = @LastSeen, LastLogIn = @LastSeen, SoftwareVersion = @SoftwareVersion WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND  MachineName = @MachineName AND SoftwareName = @SoftwareName "
				Else
					sqlCmd = "UPDATE SoftwareConnections SET LastSeen = @LastSeen WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND  MachineName = @MachineName AND SoftwareName = @SoftwareName "
				End If

			Else
				' A new row takes the current time as both LastSeen and LastLogIn.
				sqlCmd = "INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion) VALUES('afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @SoftwareName, 'Valvivio System', @LastSeen, @LastSeen, @SoftwareVersion)"
			End If
		Else
			sqlCmd = "DELETE FROM SoftwareConnections WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND MachineName = @MachineName AND SoftwareName = @SoftwareName "
		End If

		' Every branch above assigns sqlCmd, so the chosen statement always runs.
		If Not sqlCmd = Nothing Then
			Using cn As DbConnection = DAL.Common.GetNewConnection
				Using cm As DbCommand = DAL.Common.GetNewCommand(sqlCmd, cn)
					' All four parameters are added whichever statement was chosen. LastSeen is
					' sent as UTC text in yyyy-MM-dd HH:mm:ss form rather than as a DateTime
					' value.
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastSeen", DAL.DbDataType.NVarChar, -1, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@SoftwareVersion", DAL.DbDataType.NVarChar, -1, My.Application.Info.Version.ToString()))
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@MachineName", DAL.DbDataType.NVarChar, -1, Environment.MachineName))
					cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@SoftwareName", DAL.DbDataType.NVarChar, -1, My.Application.Info.Title.ToString()))
					cn.Open()
					cm.ExecuteNonQuery()
					cn.Close()
				End Using
			End Using
		End If

	End Sub
End Class
