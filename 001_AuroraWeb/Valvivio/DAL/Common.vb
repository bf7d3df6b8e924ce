Imports System.Configuration

Namespace DAL
    ''' <summary>
    ''' Connections, commands and parameters for the Valvivio database. The connection string is
    ''' the "Valvivio" entry of the host's connectionStrings (Web.config for the web client).
    ''' </summary>
    Public Module Common
        Public Const ConnectionStringName As String = "Valvivio"

        Public ReadOnly Property ConnectionString As String
            Get
                Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(ConnectionStringName)
                If setting Is Nothing Then Throw New ConfigurationErrorsException($"The connection string ""{ConnectionStringName}"" is not configured.")
                Return setting.ConnectionString
            End Get
        End Property

        Public Function GetNewConnection() As SqlConnection
            Return New SqlConnection(ConnectionString)
        End Function

        ''' <summary>
        ''' Builds a command from SQL text and (name, value) pairs; Nothing is sent as NULL.
        ''' </summary>
        Public Function GetNewCommand(sql As String, connection As SqlConnection, ParamArray parameters As Object()) As SqlCommand
            Dim command As New SqlCommand(sql, connection)
            For index As Integer = 0 To parameters.Length - 2 Step 2
                command.Parameters.AddWithValue(CStr(parameters(index)), If(parameters(index + 1), DBNull.Value))
            Next
            Return command
        End Function

        ''' <summary>
        ''' Runs a query and returns its first result set.
        ''' </summary>
        Public Function FillDataTable(sql As String, ParamArray parameters As Object()) As DataTable
            Return Run(sql, parameters, Function(command)
                                            Dim table As New DataTable()
                                            Using reader As SqlDataReader = command.ExecuteReader()
                                                table.Load(reader)
                                            End Using
                                            Return table
                                        End Function)
        End Function

        Public Function ExecuteNonQuery(sql As String, ParamArray parameters As Object()) As Integer
            Return Run(sql, parameters, Function(command) command.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' The first column of the first row; Nothing for no row or NULL.
        ''' </summary>
        Public Function ExecuteScalar(sql As String, ParamArray parameters As Object()) As Object
            Dim result As Object = Run(sql, parameters, Function(command) command.ExecuteScalar())
            If result Is DBNull.Value Then Return Nothing
            Return result
        End Function

        Private Function Run(Of TResult)(sql As String, parameters As Object(), execute As Func(Of SqlCommand, TResult)) As TResult
            Using connection As SqlConnection = GetNewConnection()
                Using command As SqlCommand = GetNewCommand(sql, connection, parameters)
                    connection.Open()
                    Return execute(command)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Runs several statements in one transaction; each item is the SQL followed by its
        ''' (name, value) pairs.
        ''' </summary>
        Public Sub ExecuteInTransaction(statements As IEnumerable(Of Object()))
            Using connection As SqlConnection = GetNewConnection()
                connection.Open()
                Using transaction As SqlTransaction = connection.BeginTransaction()
                    For Each statement As Object() In statements
                        Using command As SqlCommand = GetNewCommand(CStr(statement(0)), connection, statement.Skip(1).ToArray())
                            command.Transaction = transaction
                            command.ExecuteNonQuery()
                        End Using
                    Next
                    transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Reads a column of a row, giving the type's default for NULL or a missing column.
        ''' </summary>
        Public Function Field(Of T)(row As DataRow, column As String) As T
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return Nothing
            Dim value As Object = row(column)
            Dim target As Type = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
            If target Is GetType(Guid) AndAlso TypeOf value Is String Then Return CType(CObj(New Guid(CStr(value))), T)
            If target.IsEnum Then Return CType([Enum].ToObject(target, value), T)
            Return CType(Convert.ChangeType(value, target), T)
        End Function
    End Module
End Namespace
