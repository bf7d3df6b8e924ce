' Holds the editable fields of one credential for a web form and moves values between the form and
' a Credential object. Assigning Credential copies the stored values in, splitting a stored card
' number into batch and batch card number for batch-style types. SettingsBySite lazily builds one
' site-settings view model for each stored site setting and each site the current user can access.
' ChangedIDs tells ApplyProperties which fields the user edited: those are written to the
' credential, and the rest are refreshed from it. ApplyProperties also pastes one site's settings
' to chosen sites, applies each site's own settings, and collects every error into a dictionary
' keyed by form field name.
Imports System.ComponentModel.DataAnnotations
Imports Valvivio
Imports System.Text
Imports System.Web
Imports System.Reflection
Imports System.Threading

Public Class CredentialWebViewModel

  Private _selectedSiteIndex As Integer
  ''' <summary>
  ''' Stored as an Integer but read and written as text; a blank value resets it to 0, and a
  ''' never-set value reads back as "0".
  ''' </summary>
  Public Property SelectedSiteIndex As String
    Get
      Return _selectedSiteIndex.ToString
    End Get
    Set
      If String.IsNullOrWhiteSpace(Value) Then
        _selectedSiteIndex = 0
      Else
        If Integer.TryParse(Value, _selectedSiteIndex) Then
          ' Unparsable and out-of-range input both fall back to 0, since TryParse also writes 0 on
          ' failure. The upper bound reads SettingsBySite, which stays Nothing until Credential is
          ' set, so it is only checked once the list exists.
          If _selectedSiteIndex < 0 OrElse (SettingsBySite IsNot Nothing AndAlso _selectedSiteIndex >= SettingsBySite.Count) Then
            _selectedSiteIndex = 0
          End If
        End If
      End If

    End Set
  End Property

#Region "Backing Store Fields"
  ''' <summary>
  ''' The wrapped credential. It is Nothing until the Credential property or the constructor sets
  ''' it, and the site helpers and ApplyProperties do nothing to it while it is Nothing.
  ''' </summary>
  Private _credential As Credential
  Private _credentialID As Guid
  Private _person As Person
  Private _personID As Guid
  Private _cardFormat As CardFormat
  Private _cardFormatID As Guid
  ''' <summary>
  ''' The built card number. Empty means it must be rebuilt on the next read; once non-empty,
  ''' SetCardNumber gives it a leading "." which the CardNumber getter strips.
  ''' </summary>
  Private _cardNumber As String
  Private _batch As String
  Private _batchCardNumber As String
  Private _pinNumber As UInt32
  Private _type As Enums.CredentialType
  Private _hasLockdownAccess As Boolean
  Private _name As String
  Private _isActive As Boolean
  Private _settingsBySiteVMList As List(Of CredentialSettingsBySiteWebViewModel)
  ''' <summary>
  ''' Credential-level field names copied out of ChangedIDs. Nothing clears this list, so assigning
  ''' ChangedIDs again appends the names again.
  ''' </summary>
  Private _credentialChangedIDs As New List(Of String)
  ''' <summary>
  ''' Every changed field ID, including site-level ones; the bulk paste in ApplyProperties appends
  ''' more, and ChangedIDStrings joins them.
  ''' </summary>
  Private _changedIDs As List(Of String)
  Private _refreshOnly As Boolean = True

#End Region

#Region "ViewModel Properties"

    ''' <summary>
    ''' Joins the changed IDs with commas and no trailing comma: {"PINNumber","IsActive"} gives
    ''' "PINNumber,IsActive". Nothing gives an empty string.
    ''' </summary>
    Public ReadOnly Property ChangedIDStrings As String
        Get
            Dim sb As New StringBuilder

            If _changedIDs Is Nothing Then Return sb.ToString

            For i = 0 To _changedIDs.Count - 1
                Dim id As String = _changedIDs(i)
                sb.Append(id)

                If i < _changedIDs.Count - 1 Then sb.Append(",")

            Next

            Return sb.ToString

        End Get
    End Property

  Public Property CredentialID As Guid
    Get
      Return _credentialID
    End Get
    Set(value As Guid)
      _credentialID = value
    End Set
  End Property

  ''' <summary>
  ''' Parent and Person write the same two backing fields, so setting either one updates both and
  ''' resets PersonID to the person's ID, or to Guid.Empty for Nothing.
  ''' </summary>
  Public Property Parent As Person
    Get
      Return _person
    End Get
    Set(value As Person)
      _person = value
      If _person IsNot Nothing Then
        _personID = _person.ID
      Else
        _personID = Guid.Empty
      End If
    End Set
  End Property

  ''' <summary>
  ''' Setting PersonID directly leaves _person untouched, so the two can disagree until Person or
  ''' Parent is set again.
  ''' </summary>
  Public Property PersonID As Guid
    Get
      Return _personID
    End Get
    Set(value As Guid)
      _personID = value
    End Set
  End Property

  Public Property Person As Person
    Get
      Return _person
    End Get
    Set(value As Person)
      _person = value

      If _person IsNot Nothing Then
        _personID = _person.ID
      Else
        _personID = Guid.Empty
      End If
    End Set
  End Property

  Public Property CardFormat As CardFormat
    Get
      Return _cardFormat
    End Get
    Set(value As CardFormat)
      _cardFormat = value
      If _cardFormat IsNot Nothing Then
        _cardFormatID = _cardFormat.ID
      Else
        _cardFormatID = Guid.Empty
      End If
    End Set
  End Property

  ''' <summary>
  ''' The object is looked up in ApplicationSettings.CardFormats; an ID with no match keeps
  ''' _cardFormatID but leaves CardFormat as Nothing.
  ''' </summary>
  Public Property CardFormatID() As Guid
    Get
      Return _cardFormatID
    End Get
    Set(value As Guid)
      _cardFormatID = value
      If _cardFormatID <> Guid.Empty Then
        ' find the CardFormat object and assign it to member variable
        _cardFormat = ApplicationSettings.CardFormats.FirstOrDefault(Function(x) x.ID = _cardFormatID)

      Else
        'clear member variable
        _cardFormat = Nothing

      End If
    End Set
  End Property

  ''' <summary>
  ''' The getter rebuilds through SetCardNumber and then removes every "." (".12-3456" reads as
  ''' "12-3456"). The setter stores the raw text as the batch card number and clears the built
  ''' number, so the value is built on the next read.
  ''' </summary>
  <Required(ErrorMessageResourceName:="RequiredCardNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property CardNumber() As String
    Get
            SetCardNumber()
            If Not String.IsNullOrEmpty(_cardNumber) Then
                Return _cardNumber.Replace(".", "")
            Else
                Return String.Empty
            End If

    End Get
    Set(value As String)
      ' back-end functionality to this property calls to some properties of cardformat
      ' the cardformat takes some time to populate on the view model
      ' in order to avoid a reference to null properties, the code in this function is delegated to another procedure
      ' that is called when all view model properties are populated in the controller call
      _batchCardNumber = value
      _cardNumber = String.Empty

    End Set
  End Property

    ''' <summary>
    ''' Runs in one of two modes. With no built number and a batch card number present, it builds
    ''' one from Type, CardFormat, BatchNumber and BatchCardNumber. If the result contains "-", it
    ''' splits that result back into _batch and _batchCardNumber. Otherwise it only makes sure an
    ''' existing built number starts with ".".
    ''' </summary>
    Private Sub SetCardNumber()
        If String.IsNullOrEmpty(_cardNumber) AndAlso Not String.IsNullOrEmpty(BatchCardNumber) Then

            ' An ArgumentException from construction is swallowed. _cardNumber stays empty, so the
            ' CardNumber getter returns "" and the next read tries again.
            Try
        _cardNumber = Credential.ConstructCardNumber(Type, CardFormat, BatchNumber, BatchCardNumber)

                If _cardNumber.Contains("-") Then

                    Dim _numberCollection As String() = Split(_cardNumber.Replace(".", ""), "-")

                    ' Split the credential value as batch # - BCN
                    If _numberCollection.Count > 1 Then
                        ' Only the first two pieces are used: a built "12-3456" gives batch "12"
                        ' and number "3456", and "1-2-3" gives "1" and "2".
                        _batch = _numberCollection(0)
                        _batchCardNumber = _numberCollection(1)
                    End If

                End If

            Catch argEx As ArgumentException

            End Try

        Else
            ' Adds the prefix once: "123" becomes ".123", and ".123" is left as it is.
            If Not String.IsNullOrWhiteSpace(_cardNumber) AndAlso Not _cardNumber.StartsWith(".") Then
                _cardNumber = "." & _cardNumber
            End If
        End If
    End Sub

  <Required(ErrorMessageResourceName:="RequiredCardNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property BatchNumber As String
    Get
      Return _batch

    End Get
    Set(value As String)
      ' Clearing and rebuilding at once means the split in SetCardNumber can overwrite both _batch
      ' and _batchCardNumber with the parts of the newly built number.
      _batch = value
      _cardNumber = String.Empty
      SetCardNumber()

    End Set
  End Property

  <Required(ErrorMessageResourceName:="RequiredCardNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property BatchCardNumber As String
    Get
      Return _batchCardNumber

    End Get
    Set(value As String)
      _batchCardNumber = value
      _cardNumber = String.Empty
      SetCardNumber()

    End Set
  End Property

  Public Property HasLockdownAccess As Boolean
    Get
      Return _hasLockdownAccess
    End Get
    Set(value As Boolean)
      _hasLockdownAccess = value
    End Set
  End Property

  ''' <summary>
  ''' The PIN is kept unsigned. CUInt throws an OverflowException for a negative value, so a
  ''' negative PIN fails at assignment.
  ''' </summary>
  Public Property PINNumber() As Integer
    Get
      Return CInt(_pinNumber)
    End Get
    Set(value As Integer)
      _pinNumber = CUInt(value)
    End Set
  End Property

  ''' <summary>
  ''' The private setter ignores values that are not defined in CredentialType and keeps the
  ''' previous type; only the Credential setter assigns it.
  ''' </summary>
  Public Property Type As Enums.CredentialType
    Get
      Return _type
    End Get
    Private Set(value As Enums.CredentialType)

      If [Enum].IsDefined(GetType(Enums.CredentialType), value) Then
        _type = value
      End If

    End Set
  End Property

  ''' <summary>
  ''' The list is built on first read and stays Nothing while no credential is set.
  ''' </summary>
  Public ReadOnly Property SettingsBySite As List(Of CredentialSettingsBySiteWebViewModel)
    Get
      InitializeSettingsBySiteList()
      Return _settingsBySiteVMList
    End Get

  End Property

  ''' <summary>
  ''' Builds the list once. Every later call returns early, and because the list is only assigned
  ''' here, it is never rebuilt.
  ''' </summary>
  Friend Sub InitializeSettingsBySiteList()
    'called from the controller

    If _credential Is Nothing OrElse _settingsBySiteVMList IsNot Nothing Then Return

    _settingsBySiteVMList = New List(Of CredentialSettingsBySiteWebViewModel)(
                              From cbs In _credential.SettingsBySite
                                  Where cbs.Site IsNot Nothing
                                      Select New CredentialSettingsBySiteWebViewModel(cbs))

    ' Every site the user can access gets an entry. Sites without stored settings get new settings
    ' on the credential, flagged MarkedForDeletion. The user must be a ValvivioPrincipal, or CType
    ' throws.
    For Each site As Site In CType(HttpContext.Current.User, ValvivioPrincipal).Sites

      ' Sites that already have an entry from the stored settings are not added again.
      If _settingsBySiteVMList.FirstOrDefault(Function(x) x.SiteID = site.ID) Is Nothing Then

        Dim cbs As CredentialSettingsBySite = _credential.AddToSite(site)
        Dim cbsvm As New CredentialSettingsBySiteWebViewModel(cbs)
        cbsvm.MarkedForDeletion = True
        _settingsBySiteVMList.Add(cbsvm)

      End If
    Next

  End Sub

  Public Property SiteSettingsToCopyID As Guid
    Get
          Return _SiteSettingsToCopyID
      End Get
      Set(value As Guid)
          _SiteSettingsToCopyID = value
      End Set
  End Property
    Private _SiteSettingsToCopyID As Guid

    ''' <summary>
    ''' Source of the bulk paste in ApplyProperties; it must be an entry of SettingsBySite for the
    ''' paste to run.
    ''' </summary>
    Public Property SiteSettingsToCopy As CredentialSettingsBySiteWebViewModel
        Get
            Return _SiteSettingsToCopy
        End Get
        Set(value As CredentialSettingsBySiteWebViewModel)
            _SiteSettingsToCopy = value
        End Set
    End Property
    Private _SiteSettingsToCopy As CredentialSettingsBySiteWebViewModel

    ''' <summary>
    ''' This and the next two behaviours are passed to CloneSettingsToSites. Any of them left at
    ''' Ignore also skips recording its changed IDs after the paste.
    ''' </summary>
    Public Property GroupPasteBehaviour As Enums.CopyBehaviourOptions
        Get
            Return _GroupPasteBehaviour
        End Get
        Set(value As Enums.CopyBehaviourOptions)
            _GroupPasteBehaviour = value
        End Set
    End Property
    Private _GroupPasteBehaviour As Enums.CopyBehaviourOptions

    Public Property TempOptionsPasteBehaviour As Enums.CopyBehaviourOptions
        Get
            Return _TempOptionsPasteBehaviour
        End Get
        Set(value As Enums.CopyBehaviourOptions)
            _TempOptionsPasteBehaviour = value
        End Set
    End Property
    Private _TempOptionsPasteBehaviour As Enums.CopyBehaviourOptions

    Public Property BESTPasteBehaviour As Enums.CopyBehaviourOptions
        Get
            Return _BESTPasteBehaviour
        End Get
        Set(value As Enums.CopyBehaviourOptions)
            _BESTPasteBehaviour = value
        End Set
    End Property
    Private _BESTPasteBehaviour As Enums.CopyBehaviourOptions

    Private _copyBehaviourOptions As List(Of Enums.CopyBehaviourOptions)
  ''' <summary>
  ''' Lazily built list of paste choices; the BEST list below offers the same choices except
  ''' OverwriteEmptySettings.
  ''' </summary>
  Public ReadOnly Property CopyBehaviourOptions As List(Of Enums.CopyBehaviourOptions)
    Get
      If _copyBehaviourOptions Is Nothing Then
        _copyBehaviourOptions = New List(Of Enums.CopyBehaviourOptions)(
                    {Enums.CopyBehaviourOptions.OverwriteEmptySettings,
                     Enums.CopyBehaviourOptions.OverwriteAll,
                     Enums.CopyBehaviourOptions.Ignore})
      End If

      Return _copyBehaviourOptions
    End Get
  End Property

    Private _bestCopyBehaviourOptions As List(Of Enums.CopyBehaviourOptions)
  Public ReadOnly Property BESTCopyBehaviourOptions As List(Of Enums.CopyBehaviourOptions)
    Get
      If _bestCopyBehaviourOptions Is Nothing Then
        _bestCopyBehaviourOptions = New List(Of Enums.CopyBehaviourOptions)(
                    {Enums.CopyBehaviourOptions.OverwriteAll,
                     Enums.CopyBehaviourOptions.Ignore})
      End If

      Return _bestCopyBehaviourOptions
    End Get
  End Property

    Private _copyToSiteIDs As List(Of Guid)
  ''' <summary>
  ''' The getter never returns Nothing: a list that was never set, or was set to Nothing, is
  ''' replaced by a new empty list on read.
  ''' </summary>
  Public Property CopyToSiteIDs As List(Of Guid)
    Get
      If _copyToSiteIDs Is Nothing Then
        _copyToSiteIDs = New List(Of Guid)
      End If

      Return _copyToSiteIDs

    End Get
    Set(value As List(Of Guid))
      _copyToSiteIDs = value
    End Set
  End Property

#End Region

#Region "Credential Properties"
    ''' <summary>
    ''' The setter copies recognised credential-level names into _credentialChangedIDs, and other
    ''' IDs stay only in _changedIDs. Nothing becomes an empty list, so later Contains and Add calls
    ''' work.
    ''' </summary>
    Friend Property ChangedIDs As List(Of String)
        Get
            Return _changedIDs

        End Get
        Set(value As List(Of String))
            _changedIDs = value

            If _changedIDs IsNot Nothing Then
                For Each cid As String In _changedIDs

                    Select Case cid

                        Case "CardNumber", "BatchNumber", "BatchCardNumber", "PINNumber", "Description", "IsActive", "HasLockdownAccess"
                            _credentialChangedIDs.Add(cid)

                        Case Else
                            ' nop

                    End Select

                Next

            Else
                _changedIDs = New List(Of String)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Prefers the credential's Name and falls back to _name, the same field that Description
    ''' edits.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            If _credential Is Nothing Then
                Return _name
            End If

            Return _credential.Name

        End Get
    End Property

  ''' <summary>
  ''' Gets and sets the user-friendly name assigned to the <see cref="Credential"/>.
  ''' </summary>
  ''' <returns></returns>
  <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Description As String
    Get
      Return _name
    End Get
    Set(value As String)
      _name = value
    End Set
  End Property

  ''' <summary>
  ''' Gets and sets whether this <see cref="Credential"/> is active.
  ''' </summary>
  ''' <returns></returns>
  Public Property IsActive As Boolean
    Get
      Return _isActive
    End Get
    Set(value As Boolean)
      _isActive = value
    End Set
  End Property

  ''' <summary>
  ''' Assigning Nothing clears only _credential; the other fields keep the values they had.
  ''' </summary>
  Public Property Credential As Credential
    Get
      Return _credential

    End Get
    Set(value As Credential)
      ' clear member variables
      _credential = value

      ' set member variables if necessary
      If _credential IsNot Nothing Then
        _credentialID = _credential.ID
        ' CType throws an InvalidCastException if the parent is some other non-Nothing type.
        Parent = CType(_credential.Parent, Person)

        ' Single-field types are AsureID, CardNumber, Biometric, PayClass, and iCLASS whose card
        ' format has facility code length 0; all other types keep a batch and a number. Or
        ' evaluates every operand, while the AndAlso chain guards a Nothing CardFormat.
        If _credential.Type = Enums.CredentialType.AsureID Or
           _credential.Type = Enums.CredentialType.CardNumber Or
           _credential.Type = Enums.CredentialType.Biometric Or
           _credential.Type = Enums.CredentialType.PayClass Or
        (_credential.Type = Enums.CredentialType.iCLASS AndAlso _credential.CardFormat IsNot Nothing AndAlso _credential.CardFormat.FacilityCodeLength = 0) Then

          CardNumber = _credential.CardNumber

        Else

          If Not String.IsNullOrEmpty(_credential.CardNumber) Then
            ' Expects one leading character, then batch, "-", number. ".12-3456" gives
            ' BatchCardNumber "3456" (after the last "-") and BatchNumber "12" (from index 1 up to
            ' the first "-"). Each assignment triggers its own rebuild.
            BatchCardNumber = _credential.CardNumber.Substring(_credential.CardNumber.LastIndexOf("-") + 1)
            BatchNumber = _credential.CardNumber.Substring(1, _credential.CardNumber.IndexOf("-") - 1)

          End If

        End If

        PINNumber = _credential.PINNumber
        Type = _credential.Type
        Description = _credential.Description
        IsActive = _credential.IsActive
        HasLockdownAccess = _credential.HasLockdownAccess

      End If

    End Set
  End Property

  ''' <summary>
  ''' Needed to refresh the resolver when called.
  ''' </summary>
  Public Property RefreshOnly As Boolean
    Get
      Return _refreshOnly
    End Get
    Set(value As Boolean)
      _refreshOnly = value
    End Set
  End Property

  Public Sub New()
    ' nop
  End Sub

  ''' <summary>
  ''' The credential must not be Nothing, because its CardFormat is read after the Credential setter
  ''' runs.
  ''' </summary>
  Public Sub New(credential As Credential)
    ' provided for convenience
    Me.Credential = credential
    Me.CardFormat = credential.CardFormat

  End Sub
    ''' <returns>A Dictionary of properties and instances of ValidationException whose Message 
    ''' property returns the error message to be displayed to the user by the property name. The
    ''' return value is allowed to be an empty dictionary to indicate success.</returns>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)

        Dim validationErrors As New Dictionary(Of String, ValidationException)

        ' AndAlso binds tighter than OrElse. Access is granted for Edit-Credentials, or for
        ' Add-Credentials when the credential exists and is new.
        If HttpContext.Current.User.IsInRole("Edit-Credentials") OrElse
          HttpContext.Current.User.IsInRole("Add-Credentials") AndAlso _credential IsNot Nothing AndAlso _credential.IsNew Then
            ' The role checks use the HttpContext user, while the site list used for pasting comes
            ' from the thread principal.
            Dim _kUser As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

            ' With no credential, or no ValvivioPrincipal on the thread, nothing is applied and an
            ' empty dictionary comes back, which callers read as success.
            If _credential IsNot Nothing AndAlso _kUser IsNot Nothing Then

                If _credential.IsNew Then

                    If _credential.Type = Enums.CredentialType.MobileBLE Then

                        Try

                            If _kUser IsNot Nothing Then

                                Dim FileContents As Byte()
                                ' The session key joins the user ID, the session ID and
                                ' "mFileContent" with underscores.
                                Dim CacheQuery As String = String.Format("{0}_{1}_{2}", _kUser.ID, _kUser.SessionID, "mFileContent")
                                FileContents = DirectCast(HttpContext.Current.Session(CacheQuery), Byte())

                                Try
                                    ' Takes the first credential in the decrypted file whose
                                    ' OemInfo equals CardNumber with case ignored; CardNumber has
                                    ' its dots already removed.
                                    Dim Credential As MobileBLECredentialFile.Credential = MobileBLECredentialFile.DecryptMobileBLECredentialFile(FileContents).Credentials.FirstOrDefault(Function(x) String.Compare(x.OemInfo, CardNumber, True) = 0)
                                    If Credential IsNot Nothing Then
                                        ' An entry flagged as existing gives a card-number-in-use
                                        ' error, and no registration key is copied.
                                        If Not Credential.Exists Then
                                            _credential.RegistrationKey = Credential.RegistrationKey
                                        Else
                                            validationErrors.Add("CardNumber", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("CardNumberInUse")))
                                        End If
                                    Else
                                        validationErrors.Add("CardNumber", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("MobileBLESelectionError")))
                                    End If
                                Catch ex As Exception
                                    validationErrors.Add("CardNumber", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("MobileBLESelectionError")))
                                End Try
                            End If

                        Catch ex As ValidationException
                            validationErrors.Add("RegistrationKey", ex)

                        Catch ex As InvalidOperationException
                            '  If one exists, just ignore this call, no need to display to the user.
                            If Not validationErrors.ContainsKey("CardNumber") Then
                                validationErrors.Add("CardNumber", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("CardNumberInUse")))
                            End If

                        End Try

                    End If

                    Try
                        ' Assigning the number runs the credential's own validation. The error
                        ' goes to the batch fields or to the card number field by type, and only
                        ' if that field has no error yet, so an earlier Mobile BLE error is kept.
                        ' A batch card is stored as built, with the leading "." the getter drops.
                        _credential.CardNumber = If(String.IsNullOrEmpty(BatchNumber), CardNumber, _cardNumber)

                    Catch ex As ValidationException

                        If Not (Type = Enums.CredentialType.AsureID Or
                                               Type = Enums.CredentialType.CardNumber Or
                                               Type = Enums.CredentialType.Biometric Or
                                               Type = Enums.CredentialType.PayClass Or
                                              (Type = Enums.CredentialType.iCLASS AndAlso CardFormat IsNot Nothing AndAlso CardFormat.FacilityCodeLength = 0)) Then

                            ' the batch fields
                            If Not validationErrors.ContainsKey("BatchNumber") Then
                                validationErrors.Add("BatchNumber", ex)
                                validationErrors.Add("BatchCardNumber", ex)

                            End If

                        Else
                            ' the card number field
                            If Not validationErrors.ContainsKey("CardNumber") Then
                                validationErrors.Add("CardNumber", ex)

                            End If

                        End If

                    End Try

                End If

        ' Runs for new and existing credentials: for new ones, or for Administrator or Master
        ' users, and only when the PIN differs. Or evaluates all three checks.
        If (_credential.IsNew Or
            HttpContext.Current.User.IsInRole("Administrator") Or
            HttpContext.Current.User.IsInRole("Master")) AndAlso
          PINNumber <> _credential.PINNumber Then

                    Try
                        ' Push or pull: a PIN the user changed is written to the credential;
                        ' otherwise the form value is reset to the stored PIN, so untouched fields
                        ' never overwrite the credential.
                        If _credentialChangedIDs.Contains("PINNumber") Then
              _credential.PINNumber = CInt(_pinNumber)

            Else
              _pinNumber = CUInt(_credential.PINNumber)

            End If

          Catch valEx As ValidationException
            validationErrors.Add("PINNumber", valEx)

          End Try

        End If

        ' VB string comparison treats Nothing and "" as equal, so an empty form value against a
        ' Nothing description is not a difference. The same push-or-pull rule as for the PIN
        ' follows.
        If Description <> _credential.Description Then
          Try
            If _credentialChangedIDs.Contains("Description") Then
              _credential.Description = _name

          Else
              _name = _credential.Description

          End If

          Catch valEx As ValidationException
            validationErrors.Add("Description", valEx)

          End Try
        End If

        If _credential.IsActive <> IsActive Then
          Try
            If _credentialChangedIDs.Contains("IsActive") Then
              _credential.IsActive = _isActive

            Else
              _isActive = _credential.IsActive

            End If

          Catch valEx As ValidationException
            validationErrors.Add("IsActive", valEx)

          End Try
        End If

        ' An InvalidOperationException from the credential is also reported, wrapped as a
        ' ValidationException under HasLockdownAccess.
        If _credential.HasLockdownAccess <> HasLockdownAccess Then
          Try
            If _credentialChangedIDs.Contains("HasLockdownAccess") Then
              _credential.HasLockdownAccess = _hasLockdownAccess

            Else
              _hasLockdownAccess = _credential.HasLockdownAccess

            End If

          Catch valEx As ValidationException
            validationErrors.Add("HasLockdownAccess", valEx)

          Catch invalidEx As InvalidOperationException
            validationErrors.Add("HasLockdownAccess", New ValidationException(invalidEx.Message))

          End Try
        End If

        Dim pasteToAllSites As Boolean = False
        ' -1 means the source was not found in SettingsBySite.
        Dim selectedSiteIndex As Integer = -1

        If SiteSettingsToCopy IsNot Nothing Then

      ' If the source is not in SettingsBySite, no paste happens and no error is added for it.
      selectedSiteIndex = SettingsBySite.IndexOf(SiteSettingsToCopy)

          If selectedSiteIndex >= 0 Then

            ' The source's own settings are applied first. Its errors are keyed by its list
            ' position, for example "SettingsBySite[2].ValidTo", and they cancel the paste.
            Dim settingsBySiteErrors As Dictionary(Of String, ValidationException) = SiteSettingsToCopy.ApplyProperties()

            If SiteSettingsToCopy IsNot Nothing AndAlso settingsBySiteErrors.Count = 0 Then
              ' Don't add errors to the validation error list here. Instead, just determine if the model validated
              ' successfully and execute the bulk paste option.

              pasteToAllSites = True

            Else
              ' If a site has been selected to copy to all sites but there are unvalidated properties, they need to be shown.

              For Each err As KeyValuePair(Of String, ValidationException) In settingsBySiteErrors
                validationErrors.Add(String.Format("SettingsBySite[{0}].{1}", selectedSiteIndex, err.Key), err.Value)

              Next

            End If

          End If
        End If

        If pasteToAllSites Then
          If CopyToSiteIDs IsNot Nothing AndAlso CopyToSiteIDs.Count > 0 Then
            ' Copy credential settings to the selected sites

            Dim sitesToCopyTo As List(Of Site) = (From s As Site In _kUser.Sites Where CopyToSiteIDs.Contains(s.ID) Select s).ToList

            Try
              ' Returns the new settings for each target site. Any exception is reported with its
              ' message under the "" key.
              Dim newCredentialSettings As List(Of CredentialSettingsBySite) = Credential.CloneSettingsToSites(sitesToCopyTo,
                                                                        SiteSettingsToCopy.CredentialSettingsBySite,
                                                                        GroupPasteBehaviour,
                                                                        TempOptionsPasteBehaviour,
                                                                        BESTPasteBehaviour)

              For Each newSettings As CredentialSettingsBySite In newCredentialSettings
                ' New settings whose site has no entry in SettingsBySite are skipped.
                Dim vm As CredentialSettingsBySiteWebViewModel = SettingsBySite.FirstOrDefault(Function(x) x.SiteID = newSettings.Site.ID)

                If vm IsNot Nothing Then
                  vm.CredentialSettingsBySite = newSettings
                  vm.IsAssignedToSite = True
                  vm.CredentialID = CredentialID

                  Dim cID As String

                  'set updated booleans for the bulk paste options
                  If GroupPasteBehaviour <> Enums.CopyBehaviourOptions.Ignore OrElse
                            (TempOptionsPasteBehaviour <> Enums.CopyBehaviourOptions.Ignore AndAlso SiteSettingsToCopy.TemporaryGroup IsNot Nothing) Then

                    vm.GroupsChanged = True

                    ' A key such as "AssignedGroups_{credential ID}_{site ID}", added only once
                    ' and only when _changedIDs exists.
                    cID = $"AssignedGroups_{CredentialID}_{newSettings.Site.ID}"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If

                  End If

                  If TempOptionsPasteBehaviour <> Enums.CopyBehaviourOptions.Ignore Then
                    ' These keys use vm.UIIndex, not the list position used for error keys. Each
                    ' key is added once, and only when _changedIDs exists.
                    cID = $"SettingsBySite[{vm.UIIndex}].IsTemporary"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If
                    cID = $"SettingsBySite[{vm.UIIndex}].ValidFrom"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If
                    cID = $"SettingsBySite[{vm.UIIndex}].ValidTo"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If
                    cID = $"SettingsBySite[{vm.UIIndex}].ValidFromTime"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If
                    cID = $"SettingsBySite[{vm.UIIndex}].ValidToTime"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If
                    cID = $"SettingsBySite[{vm.UIIndex}].LimitedUses"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If
                    ' TemporaryGroup is recorded only when that license is present.
                    If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.TemporaryGroup) Then
                      cID = $"SettingsBySite[{vm.UIIndex}].TemporaryGroup"
                      If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                        _changedIDs.Add(cID)

                      End If
                    End If
                  End If

                  If BESTPasteBehaviour <> Enums.CopyBehaviourOptions.Ignore Then
                    cID = $"SettingsBySite[{vm.UIIndex}].EnableDeadboltOverride"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If

                    cID = $"SettingsBySite[{vm.UIIndex}].EnablePresent2DoorToggle"
                    If _changedIDs IsNot Nothing AndAlso Not _changedIDs.Contains(cID) Then
                      _changedIDs.Add(cID)

                    End If

                  End If

                End If
              Next

            Catch ex As Exception
              validationErrors.Add("", New ValidationException(ex.Message))

            End Try

          Else
            ' A paste was requested with no target sites selected.
            validationErrors.Add("", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoSelectedSite")))

          End If
        End If

        ' Counts every entry, including the skipped source, so error keys match list positions and
        ' cannot clash with the source's keys added above.
        Dim siteIndex As Integer = 0

        For Each cbsvm As CredentialSettingsBySiteWebViewModel In SettingsBySite

          ' The source is skipped, matched by SiteID, because its ApplyProperties already ran
          ' above.
          If SiteSettingsToCopy Is Nothing OrElse Not Object.Equals(cbsvm.SiteID, SiteSettingsToCopy.SiteID) Then

            Dim credentialSettingsBySiteErrors As Dictionary(Of String, ValidationException) = cbsvm.ApplyProperties()

            For Each err As KeyValuePair(Of String, ValidationException) In credentialSettingsBySiteErrors
              validationErrors.Add(String.Format("SettingsBySite[{0}].{1}", siteIndex, err.Key), err.Value)

            Next
          End If

          siteIndex += 1

        Next

        Dim validationResults As New List(Of ValvivioValidationError)()

        ' The results are read only when Validate returns False. Credential-level results are
        ' routed by type like the earlier card number errors, and site-level results go to the
        ' matching site entry. Results of any other instance type are ignored.
        If Not _credential.Validate(validationResults) Then
          For Each validationResult As ValvivioValidationError In validationResults
            Dim vrType As System.Type = validationResult.Instance.GetType

            ' Batch-style types report on both batch fields and single-field types on CardNumber,
            ' and a field that already has an error keeps it.
            If vrType = GetType(Credential) Then
              Dim vEx As New ValidationException($"{CType(validationResult.Instance, Credential).ToString} {validationResult.ErrorMessage}")

              If Not (Type = Enums.CredentialType.AsureID Or
                                Type = Enums.CredentialType.CardNumber Or
                                Type = Enums.CredentialType.Biometric Or
                                Type = Enums.CredentialType.PayClass Or
                              (Type = Enums.CredentialType.iCLASS AndAlso CardFormat IsNot Nothing AndAlso CardFormat.FacilityCodeLength = 0)) Then

                ' the batch fields
                If Not validationErrors.ContainsKey("BatchNumber") Then
                  validationErrors.Add("BatchNumber", vEx)
                  validationErrors.Add("BatchCardNumber", vEx)

                End If

              Else
                ' the card number field
                If Not validationErrors.ContainsKey("CardNumber") Then
                  validationErrors.Add("CardNumber", vEx)

                End If

              End If

            ElseIf vrType = GetType(CredentialSettingsBySite) Then
              ' The entry is found by comparing its settings with the result's instance. One error
              ' is added per property name, existing keys are kept, and the search stops at the
              ' first match.
              Dim i As Integer = -1

              For Each cbsvm As CredentialSettingsBySiteWebViewModel In SettingsBySite
                i += 1

                If cbsvm.CredentialSettingsBySite.Equals(CType(validationResult.Instance, CredentialSettingsBySite)) Then
                  For j = 0 To validationResult.PropertyNames.Count - 1
                    Dim key As String = String.Format("SettingsBySite[{0}].{1}", i, validationResult.PropertyNames(j))

                    If Not validationErrors.ContainsKey(key) Then
                      validationErrors.Add(key, New ValidationException($"{CType(validationResult.Instance, CredentialSettingsBySite).ToString} {validationResult.ErrorMessage}"))

                    End If

                  Next

                  Exit For

                End If

              Next

            End If
          Next
        End If

      End If

    Else
      ' Without permission, this is the only error returned and nothing is applied.
      validationErrors.Add("", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoFeaturePermission")))

    End If

    Return validationErrors

  End Function

  ''' <summary>
  ''' This and the site helpers below delegate to the credential and return Nothing or False when
  ''' none is set. They do not change the SettingsBySite list once it is built.
  ''' </summary>
  Public Function AddToSite(site As Site) As CredentialSettingsBySite

    If _credential Is Nothing Then Return Nothing

    Return _credential.AddToSite(site)

  End Function

  Public Function RemoveFromSite(site As Site) As Boolean

    Return _credential IsNot Nothing AndAlso _credential.RemoveFromSite(site)

  End Function

  Public Function HasSettingsForSite(site As Site) As Boolean

    If _credential Is Nothing Then Return False

    Return _credential.HasSettingsForSite(site)

  End Function

  Public Function GetSettingsForSite(site As Site) As CredentialSettingsBySite

    If _credential Is Nothing Then Return Nothing

    Return _credential.GetSettingsForSite(site)

  End Function

#End Region

End Class
