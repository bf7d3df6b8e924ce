' Loads a site's encryption key from the CommunicationServers table by ID and sets up shared
' cipher state in SharedValues: two 16-byte vectors and two 256-entry arrays. A blank or missing
' key makes InitEncryption return 0 without initialising the cipher. Otherwise both vectors get
' the same random bytes and the value from VB_Init is returned.
Imports System.Security.Cryptography

Friend Class Encryption

    Public Shared Function InitEncryption(ByRef eVector() As Byte, commID As Guid) As Integer

        'get the encrpytion key for the site. This is stored in the Communication Servers table in the database
        SharedValues.EncryptionKey = GetKey(commID)

        ' The arrays are re-created on every call, even when the key is blank, so any earlier
        ' state is discarded before the early return.
        ReDim SharedValues.ThreadEncryptVector(15)
        ReDim SharedValues.ThreadDecryptVector(15)
        ReDim SharedValues.Pstate(255)
        ReDim SharedValues.Pstatd(255)

        If String.IsNullOrWhiteSpace(SharedValues.EncryptionKey) Then
            'set this to zero to stop encryption in case key administration breaks.
            Return 0
        Else

            SharedValues.Pstate(0) = 0
            SharedValues.Pstatd(0) = 0

            Dim randomBytes(15) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(randomBytes)
            End Using
            ' The decrypt vector starts as a copy of the encrypt vector, so both directions begin
            ' from the same random bytes.
            For count = 0 To 15
                SharedValues.ThreadEncryptVector(count) = randomBytes(count)
                SharedValues.ThreadDecryptVector(count) = SharedValues.ThreadEncryptVector(count)
            Next

            Return SharedValues.VB_Init(3, SharedValues.ThreadEncryptVector(0), SharedValues.EncryptionKey, SharedValues.EncryptionKey.Length * 4, 2, SharedValues.encHandle)

        End If
    End Function

    Private Shared Function GetKey(commID As Guid) As String
        Dim key As String = String.Empty

        Using dbConn = DAL.Common.GetNewConnection()
            Using cmd = DAL.Common.GetNewCommand("SELECT EncryptionKey FROM [CommunicationServers] WHERE ID = @ID", dbConn)

                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DAL.DbDataType.UniqueIdentifier, 16, commID))

                dbConn.Open()

                Using reader = cmd.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow)
                    ' If no row is found or the column is NULL, key stays empty, which
                    ' InitEncryption treats as encryption being off.
                    If reader.Read AndAlso Not IsDBNull(reader(0)) Then
                        key = CStr(reader(0))
                    End If
                End Using

            End Using
        End Using

        Return key
    End Function

End Class
