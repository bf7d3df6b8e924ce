Imports System.Net.Mail

''' <summary>
''' System-wide settings: the host's name and version, the ApplicationSettings row and the lists
''' every site shares (person types, card formats, optional fields, schedules).
''' </summary>
Public Class ApplicationSettings
    Private Shared _appSettings As AppSettings
    Private Shared _smtp As SMTPSettings

    ''' <summary>
    ''' Name of the host program; it is the SoftwareName of its SoftwareConnections rows.
    ''' </summary>
    Public Shared Property ApplicationName As String = "Valvivio"

    Public Shared Property ApplicationVersion As String = ""

    ''' <summary>
    ''' The single ApplicationSettings row, read fresh on each call.
    ''' </summary>
    Friend Shared Function ReadSettingsRow() As DataRow
        Dim table As DataTable = DAL.FillDataTable("SELECT TOP 1 * FROM ApplicationSettings")
        If table.Rows.Count = 0 Then Return table.NewRow()
        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' The custom logo stored in the database, or Nothing when none is set.
    ''' </summary>
    Public Shared ReadOnly Property AuroraCustomLogo As Byte()
        Get
            Dim logo As Byte() = DAL.Field(Of Byte())(ReadSettingsRow(), "AuroraCustomLogo")
            If logo IsNot Nothing AndAlso logo.Length = 0 Then Return Nothing
            Return logo
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings As AppSettings
        Get
            If _appSettings Is Nothing Then _appSettings = New AppSettings()
            _appSettings.Refresh()
            Return _appSettings
        End Get
    End Property

    Public Shared ReadOnly Property SMTP As SMTPSettings
        Get
            If _smtp Is Nothing Then _smtp = New SMTPSettings()
            _smtp.Refresh()
            Return _smtp
        End Get
    End Property

    Public Shared ReadOnly Property PersonTypes As New BusinessObjectList(Of PersonType)(AddressOf PersonType.LoadAll)

    Public Shared ReadOnly Property CardFormats As New BusinessObjectList(Of CardFormat)(AddressOf CardFormat.LoadAll)

    ''' <summary>
    ''' Optional person fields shared by all sites (OptionalField.Site_ID is NULL).
    ''' </summary>
    Public Shared ReadOnly Property CommonOptionalFields As New BusinessObjectList(Of OptionalField)(Function() OptionalField.Load(Nothing))

    ''' <summary>
    ''' Optional person fields that belong to one site each.
    ''' </summary>
    Public Shared ReadOnly Property SiteOptionalFields As New BusinessObjectList(Of OptionalField)(AddressOf OptionalField.LoadSiteFields)

    Public Shared ReadOnly Property TimeZones As New BusinessObjectList(Of TimeZone)(AddressOf TimeZone.LoadAll)
End Class

''' <summary>
''' Web client options kept in the ApplicationSettings row.
''' </summary>
Public Class AppSettings
    Public ReadOnly Property CustomPersonIdentifier As New CustomPersonIdentifierSetting()
    Public Property MiddleNameEnabled As Boolean
    ''' <summary>
    ''' True when the key for mobile BLE credential files is stored.
    ''' </summary>
    Public Property RSAKeyExists As Boolean
    ''' <summary>
    ''' Failed sign-in attempts allowed before an account is locked.
    ''' </summary>
    Public Property MaximumFailedLoginAttempts As Integer

    Friend Sub Refresh()
        Dim row As DataRow = ApplicationSettings.ReadSettingsRow()
        MiddleNameEnabled = DAL.Field(Of Boolean)(row, "MiddleNameEnabled")
        RSAKeyExists = Not String.IsNullOrEmpty(DAL.Field(Of String)(row, "MobileBLERSAKey"))
        MaximumFailedLoginAttempts = DAL.Field(Of Integer)(row, "MaximumFailedLoginAttempts")
        CustomPersonIdentifier.IsEnabled = DAL.Field(Of Boolean)(row, "CustomPersonIdentifierEnabled")
        CustomPersonIdentifier.Name = DAL.Field(Of String)(row, "CustomPersonIdentifierName")
    End Sub
End Class

''' <summary>
''' Whether people carry a site-defined unique identifier, and what it is called.
''' </summary>
Public Class CustomPersonIdentifierSetting
    Public Property IsEnabled As Boolean
    Public Property Name As String
End Class

''' <summary>
''' Mail server settings from the ApplicationSettings row.
''' </summary>
Public Class SMTPSettings
    Public Property Server As String
    Public Property Port As Integer
    Public Property FromAddress As String
    Public Property UserName As String
    Public Property Password As String
    Public Property EnableSsl As Boolean

    Friend Sub Refresh()
        Dim row As DataRow = ApplicationSettings.ReadSettingsRow()
        Server = DAL.Field(Of String)(row, "SMTPServer")
        Port = DAL.Field(Of Integer)(row, "SMTPPort")
        FromAddress = DAL.Field(Of String)(row, "SMTPFromAddress")
        UserName = DAL.Field(Of String)(row, "SMTPUserName")
        Password = DAL.Field(Of String)(row, "SMTPPassword")
        EnableSsl = DAL.Field(Of Boolean)(row, "SMTPEnableSsl")
    End Sub

    ''' <summary>
    ''' Sends one message to every recipient; False (and a logged error) when it cannot be sent.
    ''' </summary>
    Public Function SendEmail(recipients As String(), subject As String, body As String, attachments As IEnumerable(Of Attachment), isBodyHtml As Boolean) As Boolean
        Try
            Using message As New MailMessage() With {.From = New MailAddress(FromAddress), .Subject = subject, .Body = body, .IsBodyHtml = isBodyHtml}
                For Each recipient As String In recipients
                    message.To.Add(recipient)
                Next
                If attachments IsNot Nothing Then
                    For Each attachment As Attachment In attachments
                        message.Attachments.Add(attachment)
                    Next
                End If
                Using client As New SmtpClient(Server, If(Port = 0, 25, Port)) With {.EnableSsl = EnableSsl}
                    If Not String.IsNullOrEmpty(UserName) Then client.Credentials = New Net.NetworkCredential(UserName, Password)
                    client.Send(message)
                End Using
            End Using
            Return True
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString())
            Return False
        End Try
    End Function
End Class
