Option Explicit On

Friend Class DatabaseMaintenance


    ''' <summary>
    ''' Checks that the SQL engine running the Aurora databaase is
    ''' the SQL Express.
    ''' </summary>
    Public Shared Function IsSQLServerExpress() As Boolean

        ' Stays 0 when the query yields no row, so that case also reports not Express.
        Dim eEngine As Int32

        Try

            Using this_connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(True)
                Using my_command As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT SERVERPROPERTY ('EngineEdition')", this_connection)

                    this_connection.Open()

                    Using my_reader As System.Data.Common.DbDataReader = my_command.ExecuteReader
                        If my_reader.HasRows Then
                            If my_reader.Read Then
                                eEngine = CInt(my_reader(0))
                            End If
                        End If
                    End Using

                    this_connection.Close()

                End Using
            End Using

            ' SERVERPROPERTY('EngineEdition') returns 4 for the Express edition; any other value
            ' counts as not Express.
            If eEngine = 4 Then
                Return True
            End If

            Return False

        Catch ex As Exception
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If

            ' A failure returns False, which the caller cannot tell apart from a non-Express
            ' engine.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Gets the approximate size of the Aurora database.  This can be 
    ''' used to determine if we're going to run out of space in the sql
    ''' express database.
    ''' 
    ''' There is a 10GB cap.  Once the database reaches 10GB in size, we
    ''' cannot go any further, so we need to raise alarms to let people know.
    ''' </summary>
    Public Shared Function DatabaseSize() As Double

        Try
            ' Stays 0 if no file named "Aurora" is found.
            Dim dRetVal As Double = 0
            Dim sSQL As String = String.Format("SELECT DB_NAME(database_id) AS DatabaseName, " &
                                                "Name, " &
                                                "Physical_Name, " &
                                                "CAST(Size*8/(1024.0*1024.0) AS DECIMAL(10,2)) AS SizeInGB " &
                                                "FROM sys.master_files " &
                                                "WHERE DB_NAME(database_id) = '{0}'", "Aurora")

            Using this_connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(True)
                Using my_command As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(sSQL, this_connection)

                    this_connection.Open()

                    Using my_reader As System.Data.Common.DbDataReader = my_command.ExecuteReader
                        If my_reader.HasRows Then
                            While my_reader.Read
                                ' master_files has one row per file, log included; only the file
                                ' whose logical name is "Aurora" in any case is measured, and the
                                ' first match wins.
                                If my_reader("Name").ToString.ToUpper = "AURORA" Then
                                    dRetVal = CDbl(my_reader("SizeInGB"))
                                    Exit While
                                End If
                            End While
                        End If
                    End Using

                    this_connection.Close()

                End Using
            End Using

            Return dRetVal

        Catch ex As Exception
            If SharedValues.Debug Then
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If

            ' -1 lets callers tell a failure apart from a 0 result.
            Return -1

        End Try

    End Function

End Class
