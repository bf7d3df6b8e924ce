Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace DAL

    ''' <summary>
    ''' Connections, commands and parameters for the Valvivio database through SqlClient. The
    ''' connection string is "Valvivio" in the program's configuration file.
    ''' </summary>
    Public Module Common

        Private Const ConnectionStringName As String = "Valvivio"

        Public Function GetNewConnection() As DbConnection
            Return GetNewConnection(False)
        End Function

        ''' <summary>
        ''' With serverLevel True the connection opens the master database, for queries about the
        ''' server itself (edition, database files).
        ''' </summary>
        Public Function GetNewConnection(serverLevel As Boolean) As DbConnection
            Dim builder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings(ConnectionStringName).ConnectionString)
            If serverLevel Then builder.InitialCatalog = "master"
            Return New SqlConnection(builder.ConnectionString)
        End Function

        Public Function GetNewCommand() As DbCommand
            Return New SqlCommand()
        End Function

        ''' <summary>
        ''' A command without a connection; FillDataTable opens one for it.
        ''' </summary>
        Public Function GetNewCommand(commandText As String) As DbCommand
            Return New SqlCommand(commandText)
        End Function

        Public Function GetNewCommand(commandText As String, connection As DbConnection) As DbCommand
            Return New SqlCommand(commandText, CType(connection, SqlConnection))
        End Function

        Public Function CreateParameter(name As String, type As DbDataType, size As Integer) As DbParameter
            Dim parameter As New SqlParameter(name, CType(Nothing, Object)) With {.Size = size}
            If type = DbDataType.Structured Then
                parameter.SqlDbType = SqlDbType.Structured
            Else
                parameter.DbType = CType(type, DbType)
            End If
            Return parameter
        End Function

        Public Function CreateParameter(name As String, type As DbDataType, size As Integer, sourceColumn As String, version As DataRowVersion, isNullable As Boolean, direction As ParameterDirection) As DbParameter
            Dim parameter As DbParameter = CreateParameter(name, type, size)
            parameter.SourceColumn = sourceColumn
            parameter.SourceVersion = version
            parameter.IsNullable = isNullable
            parameter.Direction = direction
            Return parameter
        End Function

        ''' <summary>
        ''' Nothing is sent as NULL.
        ''' </summary>
        Public Function CreateParameterWithValue(name As String, type As DbDataType, size As Integer, value As Object) As DbParameter
            Dim parameter As DbParameter = CreateParameter(name, type, size)
            parameter.Value = If(value, DBNull.Value)
            Return parameter
        End Function

        ''' <summary>
        ''' Fills table with the rows of command. A command without a connection gets a new one,
        ''' which is closed again afterwards.
        ''' </summary>
        Public Sub FillDataTable(command As DbCommand, table As DataTable)
            Using adapter As New SqlDataAdapter(CType(command, SqlCommand))
                If command.Connection IsNot Nothing Then
                    adapter.Fill(table)
                    Return
                End If
                Using connection As DbConnection = GetNewConnection()
                    command.Connection = connection
                    adapter.Fill(table)
                    command.Connection = Nothing
                End Using
            End Using
        End Sub

    End Module

End Namespace
