Namespace DAL
    Public Class DbExtensions
        ''' <summary>
        ''' Whether the database can be reached; CheckConnection runs at the start of every web
        ''' request and CanConnect is read at its end.
        ''' </summary>
        Public Class DatabaseState
            Private Shared _canConnect As Boolean = True

            Public Shared ReadOnly Property CanConnect As Boolean
                Get
                    Return _canConnect
                End Get
            End Property

            Public Shared Sub CheckConnection()
                Try
                    ' A pooled connection would open without reaching the server, so the check
                    ' uses an unpooled one.
                    Dim builder As New SqlConnectionStringBuilder(Common.ConnectionString) With {.Pooling = False, .ConnectTimeout = 2}
                    Using connection As New SqlConnection(builder.ConnectionString)
                        connection.Open()
                    End Using
                    _canConnect = True
                Catch ex As Exception
                    _canConnect = False
                End Try
            End Sub
        End Class
    End Class
End Namespace
