Imports Valvivio
Imports Valvivio.Enums
Imports System.Web
Imports System.Text
Imports System.Threading
Imports System.ComponentModel.DataAnnotations
Imports AuroraWeb.HtmlHelpers

''' <summary>
''' Holds the add-mobile-credential screen: the credentials read from the uploaded file kept in
''' session, the chosen credential number and the target person.
''' </summary>
Public Class MobileCredentialWebViewModel
#Region "Private Variables"
    Private _mobileCredentialFile As MobileBLECredentialFile
    Private _mobileCredentialOptions As List(Of MobileBLECredentialFile.Credential)
    Private _personID As Guid
    Private _person As Person
    Private _credentialType As Nullable(Of CredentialType)
    Private _proceedWithAddMobileCredential As Boolean
    Private _CredentialNumber As String
    ''' <summary>
    ''' Used to display the generated File Body Text to the user
    ''' </summary>
    ''' <remarks></remarks>
    Private _Registration As String
#End Region
#Region "Public Properties"
    Public ReadOnly Property MobileCredentialOptions() As List(Of MobileBLECredentialFile.Credential)
        Get
            Return _mobileCredentialOptions
        End Get
    End Property

    ''' <summary>
    ''' Used by the page when filling in the mobile credential options based on the first found usable upload file that was loaded and saved as session date
    ''' </summary>
    ''' <param name="order"></param>
    ''' <remarks></remarks>
    Friend Sub SetMobileCredentialOptions(ByVal order As MobileBLECredentialFile)
        _mobileCredentialFile = order

        If order IsNot Nothing Then
            ' The credentials are copied into a new list, so clearing the options later does not
            ' empty the file's own collection. A Nothing file keeps the previous options and only
            ' drops the file reference.
            _mobileCredentialOptions = New List(Of MobileBLECredentialFile.Credential)(From c In _mobileCredentialFile.Credentials Select c)
        End If
    End Sub

    ''' <summary>
    ''' Used by the page at the cancellation of the Add credential or wrong file type at the upload
    ''' </summary>
    ''' <param name="order"></param>
    ''' <remarks></remarks>
    Friend Sub SetMobileCredentialOptions(ByVal order As List(Of MobileBLECredentialFile.Credential))
        ' The given list is kept by reference, not copied, so ClearMobileCredentialOptions will
        ' also empty the caller's list.
        _mobileCredentialOptions = order
    End Sub
    ''' <summary>
    ''' This is already done now in the Post-Redirect-Get pattern from the UCS_MobileCredentialFiles.ascx.vb
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ClearMobileCredentialOptions()
        If _mobileCredentialOptions IsNot Nothing Then
            ' Clearing before dropping the reference empties the list for anyone else still
            ' holding it.
            _mobileCredentialOptions.Clear()
        End If
        _mobileCredentialOptions = Nothing
    End Sub
    Public Property CredentialType() As Nullable(Of CredentialType)
        Get
            Return _credentialType
        End Get
        Set(ByVal value As Nullable(Of CredentialType))
            _credentialType = value
        End Set
    End Property
    Public Property PersonID() As Guid
        Get
            Return _personID
        End Get
        Set(ByVal value As Guid)
            ' The lookup runs only when the ID changes, so setting the same ID again keeps
            ' whatever person is already held. If the user is not an authenticated
            ' ValvivioPrincipal, only the ID changes and _person stays as it was.
            If Not Object.Equals(value, _personID) Then
                _personID = value
                If TypeOf HttpContext.Current.User Is ValvivioPrincipal AndAlso HttpContext.Current.User.Identity.IsAuthenticated Then
                    Dim person As Person = DirectCast(HttpContext.Current.User, ValvivioPrincipal).People.GetPerson(value)
                    If person Is Nothing Then
                        ' A miss may mean the cached people list is stale, so it is refreshed once
                        ' and the lookup retried. The person can still be Nothing after that.
                        DirectCast(HttpContext.Current.User, ValvivioPrincipal).People.Refresh(False)
                        person = DirectCast(HttpContext.Current.User, ValvivioPrincipal).People.GetPerson(value)
                    End If
                    _person = person
                End If
            End If
        End Set
    End Property
    Public Property Person() As Person
        Get
            Return _person
        End Get
        Set(ByVal value As Person)
            _person = value
            ' value must not be Nothing, because its ID is read directly. Setting the person this
            ' way skips the lookup done by PersonID.
            _personID = value.ID
        End Set
    End Property


    Public Property CredentialNumber() As String
        Get
            Return _CredentialNumber
        End Get
        Set(ByVal value As String)
            _CredentialNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Used to display the generated File Body Text to the user.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Registration() As String
        Get
            Return _Registration
        End Get
        Set(ByVal value As String)
            _Registration = value
        End Set
    End Property

    Public Property ProceedWithAddMobileCredential() As Boolean
        Get
            Return _proceedWithAddMobileCredential

        End Get
        Set(ByVal value As Boolean)
            _proceedWithAddMobileCredential = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Remember that now there may be further validation steps before the AddMobileCredential method is called.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' The Dictionary<String, ValidationException> returned should indicate to the View how the specified
    ''' properties should change to reflect the validation errors.
    ''' If that Dictionay is empty this should mean that the properties are validated and the View should
    ''' proceed with its tasks.
    ''' At the moment if nothing is in the Dictionary the View proceeds to trigger the Controller to Call AddMobileCredential.
    ''' </remarks>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
        ' An empty dictionary means the properties are valid. Each path adds at most one error,
        ' always under "MobileCredentialOptions", so Add never meets a duplicate key.
        Dim res As New Dictionary(Of String, ValidationException)
        ' Without the proceed flag, only the presence of the loaded options is checked and the
        ' credential number is ignored.
        If _proceedWithAddMobileCredential Then
            If _mobileCredentialOptions IsNot Nothing Then
                If Not String.IsNullOrEmpty(CredentialNumber) Then
                    ' The number is matched against OemInfo ignoring case. If several credentials
                    ' match, the first one wins.
                    Dim oneCred As MobileBLECredentialFile.Credential = _mobileCredentialOptions.FirstOrDefault(Function(x) String.Compare(x.OemInfo, CredentialNumber, True) = 0)

                    'Nothing selected
                    'Or the CredentialNumber refers to an already existing Credential
                    If oneCred Is Nothing OrElse oneCred.Exists Then
                        ' No match gives PleaseSelectCredential. A match that already exists gives
                        ' CardNumberInUse.
                        If oneCred Is Nothing Then
                            res.Add("MobileCredentialOptions", New ValidationException(AuroraWebExtensions.RetrieveResource("PleaseSelectCredential")))
                        Else
                            res.Add("MobileCredentialOptions", New ValidationException(AuroraWebExtensions.RetrieveResource("CardNumberInUse")))
                        End If
                    End If
                Else
                    res.Add("MobileCredentialOptions", New ValidationException(AuroraWebExtensions.RetrieveResource("PleaseSelectCredential")))
                End If
            Else
                'can this happen?
                res.Add("MobileCredentialOptions", New ValidationException(AuroraWebExtensions.RetrieveResource("MobileBLEFileMissing")))
            End If
        Else
            'missing Registration/Credential Body
            If _mobileCredentialOptions Is Nothing Then
                res.Add("MobileCredentialOptions", New ValidationException(AuroraWebExtensions.RetrieveResource("MobileBLEFileMissing")))
            End If
        End If

        Return res
    End Function


    ''' <summary>
    ''' Uses the session object to fill in the mobile credential options; returns any error message as a String
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' There will be a proper Read only Property (that will return the Credentials List) because it was decided 
    ''' that only one upload file will be permitted (instead of multiple select in the FileUpload control)
    ''' </remarks>
    Friend Function RetrieveOptions() As String
        Dim str As New StringBuilder
        ' Without a ValvivioPrincipal on the thread, nothing is loaded and an empty string is
        ' returned.
        Dim key As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If key IsNot Nothing Then
            ' The key ties the upload to this user and session, e.g.
            ' "{ID}_{SessionID}_mFileContent". Whatever stores the file must use the same format.
            Dim mFileSessionKey As String = String.Format("{0}_{1}_{2}", key.ID, key.SessionID, "mFileContent")
            Dim mFileContent As Byte() = CType(HttpContext.Current.Session(mFileSessionKey), Byte())
            ' A missing session entry leaves the current options unchanged and returns no error.
            If mFileContent IsNot Nothing Then
                Try
                    ' Any failure while decrypting or reading the file is reported as a single
                    ' resource message, and the previous options stay in place.
                    Me.SetMobileCredentialOptions(MobileBLECredentialFile.DecryptMobileBLECredentialFile(mFileContent))
                Catch ex As Exception
                    str.AppendLine(AuroraWebExtensions.RetrieveResource("MobileBLEFileError"))

                End Try
            End If
        End If
        Return str.ToString
    End Function
End Class
