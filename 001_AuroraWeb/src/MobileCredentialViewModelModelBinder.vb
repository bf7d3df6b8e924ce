' Binds the add-mobile-credential form. For Add-Credentials users it fills in the person and the
' credential type only where the model lacks them. For a MobileBLE credential with a known person,
' it reads the uploaded credential file and stores the bytes in session, then copies the
' credential number and the proceed flag. Otherwise it flags the person field. ApplyProperties
' then runs for every caller, and its errors become ModelState errors.
Imports System.Web
Imports System.Web.Mvc
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.ComponentModel.DataAnnotations
Imports Valvivio
Imports AuroraWeb.HtmlHelpers

''' <summary>
''' Class that represent the MobileCredential Web ModelBinder which performs model binding 
''' for the input parameters to the web based MobileCredentialWebViewModel.
''' </summary>
Public Class MobileCredentialViewModelModelBinder
    Implements IModelBinder
    Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel

        Dim request = controllerContext.RequestContext.HttpContext.Request
        Dim form = controllerContext.HttpContext.Request.Form

        Dim viewModel As MobileCredentialWebViewModel
        'get the view model
        If TypeOf bindingContext.Model Is MobileCredentialWebViewModel Then
            viewModel = TryCast(bindingContext.Model, MobileCredentialWebViewModel)
        Else
            viewModel = New MobileCredentialWebViewModel()
        End If

        'only configure if user have properly credentials
        If HttpContext.Current.User.IsInRole("Add-Credentials") Then
            'clientProperty Id: PersonID
            If Object.Equals(viewModel.PersonID, Guid.Empty) OrElse viewModel.Person Is Nothing Then
                Dim PersonID As Guid = GetValue(Of Guid)(bindingContext, "PersonID")
                viewModel.PersonID = PersonID
            End If
            'clientProperty Id: CredentialType
            If Not viewModel.CredentialType.HasValue Then
                Dim type As Valvivio.Enums.CredentialType = GetValue(Of Valvivio.Enums.CredentialType)(bindingContext, "CredentialType")
                viewModel.CredentialType = type
            End If
            'carry person validation to the client
            If viewModel.Person IsNot Nothing AndAlso (CType(viewModel.CredentialType, Valvivio.Enums.CredentialType?) = Enums.CredentialType.MobileBLE) Then
                'clientProperty :File
                Dim fileerrors = RetrieveUploadedMobileBLEContent(controllerContext.RequestContext.HttpContext.Request, viewModel)
                ' All file problems are joined into one message under the "File" key.
                If Not String.IsNullOrEmpty(fileerrors) Then bindingContext.ModelState.AddModelError("File", fileerrors)
                'clientProperty Id: CredentialNumber
                Dim CredentialNumber As String = GetValue(Of String)(bindingContext, "CredentialNumber")
                viewModel.CredentialNumber = CredentialNumber

                'clientProperty Id: ProceedWithAddMobileCredential
                Dim ProceedAddMobileCredential As Boolean = GetValue(Of Boolean)(bindingContext, "ProceedWithAddMobileCredential")
                viewModel.ProceedWithAddMobileCredential = ProceedAddMobileCredential

            Else
                'clientProperty Id: Person
                bindingContext.ModelState.AddModelError("Person", AuroraWebExtensions.RetrieveResource("PersonOrCredentialTypeInvalid"))

            End If

        End If

        ' This runs even when the user lacks Add-Credentials. A Nothing result is tolerated here.
        Dim validationErrors = viewModel.ApplyProperties
        If validationErrors IsNot Nothing Then
            For Each prop As KeyValuePair(Of String, ValidationException) In validationErrors
                bindingContext.ModelState.AddModelError(prop.Key, prop.Value.Message)
            Next
        End If

        Return viewModel

    End Function
    Private Function GetValue(Of T)(bindingContext As ModelBindingContext, key As String) As T
        Dim result As T = Nothing
        Dim value = bindingContext.ValueProvider.GetValue(key)
        If value IsNot Nothing Then
            Try
                result = value.ConvertTo(GetType(T))
            Catch ex As Exception
                result = Nothing
            End Try
        End If

        Return result
    End Function
    ''' <summary>
    ''' Checks each uploaded file and returns the collected error text, one line per problem, or an
    ''' empty string. The session key combines the principal's ID, its session ID and a fixed
    ''' suffix, so each session holds one file's bytes.
    ''' </summary>
    Private Function RetrieveUploadedMobileBLEContent(request As HttpRequestBase, credentialvm As MobileCredentialWebViewModel) As String
        Dim user As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim errors As New Text.StringBuilder()
        If credentialvm IsNot Nothing Then
            Dim displayError As Boolean
            'current session key to store the file
            Dim sessionKey As String = String.Format("{0}_{1}_{2}", user.ID, user.SessionID, "mFileContent")

            For i As Integer = 0 To HttpContext.Current.Request.Files.Count - 1
                displayError = False
                Dim hpf As HttpPostedFile = HttpContext.Current.Request.Files(i)
                ' A file is rejected only when its content type is not application/octet-stream
                ' (compared case-insensitively) and its lower-cased name does not end in "kbmc".
                ' Meeting either test is enough to pass.
                If hpf IsNot Nothing AndAlso hpf.ContentLength > 0 AndAlso
                    (String.Compare(hpf.ContentType, "application/octet-stream", True) <> 0 AndAlso Not hpf.FileName.ToLower().EndsWith("kbmc")) Then
                    'double check the content type, then check that the file name ends with kbmc
                    displayError = True
                    ' A rejected file clears any options and session bytes from an earlier upload,
                    ' so stale data is not kept.
                    credentialvm.ClearMobileCredentialOptions()
                    HttpContext.Current.Session(sessionKey) = Nothing
                    errors.AppendLine(AuroraWebExtensions.RetrieveResource("MobileBLEFileError"))
                End If
                If Not displayError And hpf.ContentLength > 0 Then
                    ' The buffer is sized to ContentLength and filled by a single Read call.
                    Dim fileContent(hpf.ContentLength - 1) As Byte
                    'populate file content
                    hpf.InputStream.Read(fileContent, 0, hpf.ContentLength)
                    'set mobile credential properties through an options object:
                    credentialvm.ClearMobileCredentialOptions() 'rest session object first then check if the file resembles a valid mobile ble credential
                    ' Options and session are reset before decrypting, so a file that fails leaves
                    ' nothing from the previous upload behind.
                    HttpContext.Current.Session(sessionKey) = Nothing
                    Try
                        credentialvm.SetMobileCredentialOptions(MobileBLECredentialFile.DecryptMobileBLECredentialFile(fileContent))
                        ' The raw bytes are stored only after the options were set without
                        ' error, and only when the principal is a ValvivioPrincipal.
                        If user IsNot Nothing Then HttpContext.Current.Session(sessionKey) = fileContent
                    Catch ex As System.IO.InvalidDataException
                        ' A malformed file, or any unexpected error, adds the generic file error
                        ' resource. An InvalidOperationException instead passes its own message
                        ' through.
                        errors.AppendLine(AuroraWebExtensions.RetrieveResource("MobileBLEFileError"))
                        displayError = True
                    Catch ex As System.InvalidOperationException
                        errors.AppendLine(ex.Message)
                        displayError = True
                    Catch exx As Exception
                        errors.AppendLine(AuroraWebExtensions.RetrieveResource("MobileBLEFileError"))
                        displayError = True
                    End Try
                ElseIf Not displayError And hpf.ContentLength = 0 Then
                    'use existing keycard properties:
                    Dim originalValue As String = credentialvm.RetrieveOptions
                    If Not String.IsNullOrEmpty(originalValue) Then
                        errors.AppendLine(originalValue)
                    End If
                End If

            Next
        End If
        ' Returns the accumulated text, which is empty when no file raised a problem.
        Return errors.ToString
    End Function
End Class
