' Binds one person record to a web edit form. Assigning ID or Person loads the record, copies its
' values into local fields and builds child view models for common optional fields and for each
' site the signed-in user can see. ApplyProperties later writes the posted values back to the
' person, but only for fields the client listed in ChangedIDs and only as the user's roles allow.
' It returns validation exceptions keyed by model property paths such as "CommonFields[2].Value".
' Person must be set and ChangedIDs assigned before ApplyProperties runs, and CleanUp clears
' pending photo work and temporary photo files afterwards.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports System.Drawing
Imports System.IO
Imports System.Web

#End Region

#Region " PersonWebViewModel "

Public Class PersonWebViewModel

#Region " Fields "

    ''' <summary>
    ''' Allowed values for SelectedTab, and also the values SelectedSiteOptFieldExpander is checked
    ''' against; any other value falls back to "#credential-tab".
    ''' </summary>
    Private _personTabOptions As String() = {"#credential-tab", "#optional-fields-tab", "#general-info-tab", "#site-enrollment-tab", "#transactions-tab", "#visit-tab"}
    Private _selectedTab As String = "#credential-tab"
    Private _selectedSiteOptFieldExpander As String
    ''' <summary>
    ''' Kept within the bounds of EnrolledSites by the SelectedSiteOptFieldExpanderIndex setter,
    ''' with 0 as the fallback.
    ''' </summary>
    Private _selectedSiteOptFieldExpanderIndex As Integer = 0
    Private _person As Valvivio.Person
    ''' <summary>
    ''' Stays Guid.Empty until the ID or Person setter assigns it.
    ''' </summary>
    Private _id As Guid = Guid.Empty
    Private _adLink As Boolean
    Private _accessibility As Boolean
    Private _defaultPhoto As Valvivio.ValvivioImage
    Private _givenName As String
    Private _email As String
    Private _isActive As Boolean
    Private _middleName As String
    Private _surname As String
    Private _type As Valvivio.PersonType
    ''' <summary>
    ''' Filled by the Person setter and Nothing until then; its order fixes the index used in
    ''' "CommonFields[i]" error keys.
    ''' </summary>
    Private _commonFields As List(Of PersonOptionalFieldViewModel)
    Private _credentials As Valvivio.CredentialList
    Private _enrolledSites As Valvivio.PersonSettingsBySiteList
    Private _photos As Valvivio.ValvivioImageList
    Private _name As String
    Private _wasModified As Boolean
    Private _comment As String
    Private _personTypeID As Guid
    ''' <summary>
    ''' One entry per site of the signed-in principal, built by the Person setter; its order fixes
    ''' the index used in "EnrolledSites[i]" error keys.
    ''' </summary>
    Private _settingsBySite As List(Of PersonSettingsBySiteViewModel)
    Private _transactions As Valvivio.TransactionList
    Private _changedIDs As String()
    ''' <summary>
    ''' Filled by the ChangedIDs setter with IDs that carry neither the "EnrolledSites" nor the
    ''' "CommonFields" prefix; ApplyProperties copies a person field only when its name is in this
    ''' list.
    ''' </summary>
    Private _personChangedIDs As List(Of String) = New List(Of String)
    Private _optionalFieldChangedIDs As List(Of String) = New List(Of String)
    Private _siteEnrollmentChangedIDs As List(Of String) = New List(Of String)
    Private _customUniqueIdentifier As String
    ''' <summary>
    ''' Kept as a string because it holds either the Guid text of an existing photo or the temporary
    ''' file name of a photo added in this post; ApplyProperties tells the two apart by whether
    ''' Guid.TryParse succeeds.
    ''' </summary>
    Private _defaultPhotoID As String = String.Empty
    ''' <summary>
    ''' Rebuilt by ApplyProperties from the person's photos before any removal, so it lists the IDs
    ''' the person had when the call began.
    ''' </summary>
    Private _photoIDs As List(Of Guid) = New List(Of Guid)
    ''' <summary>
    ''' File names relative to the ~/TempImages/ folder; ApplyProperties turns each one into a new
    ''' person photo.
    ''' </summary>
    Private _addedPhotoIDs As List(Of String) = New List(Of String)
    Private _removedPhotoIDs As List(Of Guid) = New List(Of Guid)
    Private _refreshOnly As Boolean = True
    Private AccessibilityValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Accessibility"}
    Private GivenNameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GivenName"}
    Private IsActiveValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsActive"}
    Private MiddleNameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "MiddleName"}
    Private SurnameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Surname"}

#End Region

#Region " Properties "

    ''' <summary>
    ''' The setter accepts only values in _personTabOptions; for example "#unknown-tab", an empty
    ''' string or Nothing all become "#credential-tab".
    ''' </summary>
    Public Property SelectedTab As String
        Get
            Return _selectedTab
        End Get
        Set(ByVal value As String)
            If String.IsNullOrWhiteSpace(value) OrElse Not _personTabOptions.Contains(value) Then
                _selectedTab = "#credential-tab"
            Else
                _selectedTab = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked against the same tab list as SelectedTab, so any value outside that list is stored
    ''' as "#credential-tab".
    ''' </summary>
    Public Property SelectedSiteOptFieldExpander As String
        Get
            Return _selectedSiteOptFieldExpander
        End Get
        Set(ByVal value As String)
            If String.IsNullOrWhiteSpace(value) OrElse Not _personTabOptions.Contains(value) Then
                _selectedSiteOptFieldExpander = "#credential-tab"
            Else
                _selectedSiteOptFieldExpander = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposed as a string so the posted form value can bind directly. For example, "1" with three
    ''' sites stores 1, "5" with three sites stores 0, and "abc" stores 0 because a failed
    ''' Integer.TryParse writes 0 to its output. A numeric value reads EnrolledSites.Count, so
    ''' Person must already be set.
    ''' </summary>
    Public Property SelectedSiteOptFieldExpanderIndex As String
        Get
            Return _selectedSiteOptFieldExpanderIndex.ToString
        End Get
        Set(ByVal value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _selectedSiteOptFieldExpanderIndex = 0
            Else
                If Integer.TryParse(value, _selectedSiteOptFieldExpanderIndex) Then
                    If _selectedSiteOptFieldExpanderIndex < 0 OrElse _selectedSiteOptFieldExpanderIndex >= EnrolledSites.Count Then
                        _selectedSiteOptFieldExpanderIndex = 0
                    End If
                End If
            End If
        End Set
    End Property

    Public Property ID As Guid
        Get
            Return _id
        End Get
        Set(ByVal value As Guid)
            _id = value
            ' The person is loaded only once, when none is set yet and the user is an
            ' authenticated ValvivioPrincipal. On a miss, the people list is refreshed and the
            ' lookup retried once. If it still fails, the Person setter ignores Nothing and no
            ' person is set.
            If _person Is Nothing AndAlso TypeOf HttpContext.Current.User Is Valvivio.ValvivioPrincipal AndAlso HttpContext.Current.User.Identity.IsAuthenticated Then
                Dim person As Valvivio.Person = CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).People.GetPerson(value)
                If person Is Nothing Then
                    CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).People.Refresh(False)
                    person = CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).People.GetPerson(value)
                End If
                Me.Person = person
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies the person's values into local backing fields, so form edits bound to this model do
    ''' not reach the person until ApplyProperties. Assigning Nothing is ignored and leaves the
    ''' current state unchanged.
    ''' </summary>
    Public Property Person As Valvivio.Person
        Get
            Return _person
        End Get
        Set(ByVal value As Valvivio.Person)
            If value IsNot Nothing Then
                _person = value
                ' An existing person has any pending changes discarded and is reloaded, so the
                ' view model starts from stored values; a new person keeps its in-memory values.
                If Not _person.IsNew Then
                    _person.RejectChanges()
                    _person.Refresh(False)
                End If
                _id = _person.ID
                _accessibility = _person.Accessibility
                _givenName = _person.GivenName
                _isActive = _person.IsActive
                _middleName = _person.MiddleName
                _surname = _person.Surname
                _type = _person.Type
                _personTypeID = _type.ID
                _comment = _person.Comment
                _name = _person.Name
                _email = _person.Email
                _customUniqueIdentifier = _person.CustomUniqueIdentifier
                _adLink = _person.ADlink

                'store transactions locally to prevent loading of a "person"
                If Not _transactions Is Nothing Then
                    ' The previous transaction list is disposed before being replaced, so repeated
                    ' Person assignments do not leave the old list open.
                    _transactions.Dispose()
                End If
                _transactions = New Valvivio.TransactionList(_person)

                Dim commonFields As List(Of PersonOptionalFieldViewModel) = New List(Of PersonOptionalFieldViewModel)
                ' Existing optional field values come first; the next loop adds an empty
                ' placeholder for each application-wide common optional field that the person has
                ' no value for yet.
                For Each field As Valvivio.PersonOptionalField In _person.CommonFields
                    commonFields.Add(New PersonOptionalFieldViewModel(field))
                Next
                For Each optField As Valvivio.OptionalField In Valvivio.ApplicationSettings.CommonOptionalFields
                    Dim optFieldID As Guid = optField.ID
                    If _person.CommonFields.FirstOrDefault(Function(x) Object.Equals(x.OptionalField.ID, optFieldID)) Is Nothing Then
                        Dim pofvm As PersonOptionalFieldViewModel = New PersonOptionalFieldViewModel With {.Person = _person, .OptionalField = optField}
                        commonFields.Add(pofvm)
                    End If
                Next
                ' Sorting by optional field name gives the form a stable order, which the
                ' "CommonFields[i]" keys in ApplyProperties depend on.
                _commonFields = commonFields.OrderBy(Function(x) x.OptionalField.Name).ToList
                _settingsBySite = New List(Of PersonSettingsBySiteViewModel)
                ' Every site of the signed-in principal gets a view model, whether the person is
                ' enrolled there or not. Enrolled sites wrap the existing settings, and the others
                ' carry only the person and the site.
                For Each site As Valvivio.Site In CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites
                    Dim siteID As Guid = site.ID
                    Dim settings As Valvivio.PersonSettingsBySite = _person.EnrolledSites.FirstOrDefault(Function(psbys) psbys.Site IsNot Nothing AndAlso Object.Equals(psbys.Site.ID, siteID))
                    Dim binding As New PersonSettingsBySiteViewModel
                    If settings IsNot Nothing Then
                        binding.PersonSettingsBySite = settings
                    Else
                        binding.Person = _person
                        binding.Site = site
                    End If
                    _settingsBySite.Add(binding)
                Next

                If _person.DefaultPhoto IsNot Nothing Then
                    ' DefaultPhotoID starts as the Guid text of the current default photo, so a
                    ' form post that leaves it unchanged matches the person and sets nothing.
                    Me.DefaultPhotoID = _person.DefaultPhoto.ID.ToString
                End If

                ' A new person opens on the optional fields tab. Otherwise the same role order as
                ' the constructor applies: View-Credentials, then View-OptionalFields, then
                ' general info.
                If Me.Person.IsNew Then
                    _selectedTab = "#optional-fields-tab"
                ElseIf HttpContext.Current.User.IsInRole("View-Credentials") Then
                    _selectedTab = "#credential-tab"
                ElseIf HttpContext.Current.User.IsInRole("View-OptionalFields") Then
                    _selectedTab = "#optional-fields-tab"
                Else
                    _selectedTab = "#general-info-tab"
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property ADlink As Boolean
        Get
            Return _adLink
        End Get
    End Property

    Public Property Accessibility As Boolean
        Get
            Return _accessibility
        End Get
        Set(ByVal value As Boolean)
            _accessibility = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most properties here, this one reads and writes the person directly rather than a
    ''' backing field, so Person must be set first.
    ''' </summary>
    Public Property DefaultPhoto As Valvivio.ValvivioImage
        Get
            Return _person.DefaultPhoto
        End Get
        Set(ByVal value As Valvivio.ValvivioImage)
            _person.DefaultPhoto = value
        End Set
    End Property

    ''' <summary>
    ''' GivenName is required and limited to 50 characters; the error texts come from the
    ''' DataValidation resources.
    ''' </summary>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredGivenName")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthGivenName")>
    Public Property GivenName As String
        Get
            Return _givenName
        End Get
        Set(ByVal value As String)
            _givenName = value
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property

    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthMiddleName")>
    Public Property MiddleName As String
        Get
            Return _middleName
        End Get
        Set(ByVal value As String)
            _middleName = value
        End Set
    End Property

    ''' <summary>
    ''' Surname has the same rules as GivenName: it is required and limited to 50 characters.
    ''' </summary>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredSurname")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthSurname")>
    Public Property Surname As String
        Get
            Return _surname
        End Get
        Set(ByVal value As String)
            _surname = value
        End Set
    End Property

    <RegularExpression("\w+([-+.']\w+)*@\w+([-.]\w+)*", ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="DataTypeEmail")>
    Public Property Email As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property

    Public Property Type As Valvivio.PersonType
        Get
            Return _type
        End Get
        Set(ByVal value As Valvivio.PersonType)
            _type = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the ID also resolves Type from the application's person types. An unknown Guid, such
    ''' as one that matches no type, makes Type the first entry in PersonTypes while _personTypeID
    ''' keeps the posted value.
    ''' </summary>
    Public Property TypeID As Guid
        Get
            Return _personTypeID
        End Get
        Set(ByVal value As Guid)
            _personTypeID = value
            Dim type As Valvivio.PersonType = Valvivio.ApplicationSettings.PersonTypes.FirstOrDefault(Function(x) Object.Equals(x.ID, _personTypeID))
            If type Is Nothing Then type = Valvivio.ApplicationSettings.PersonTypes(0)
            Me.Type = type
        End Set
    End Property

    Public ReadOnly Property CommonFields As List(Of PersonOptionalFieldViewModel)
        Get
            Return _commonFields
        End Get
    End Property

    ''' <summary>
    ''' Credentials and Photos come live from the person and return Nothing until Person is set.
    ''' </summary>
    Public ReadOnly Property Credentials As Valvivio.CredentialList
        Get
            If _person Is Nothing Then Return Nothing
            Return _person.Credentials
        End Get
    End Property

    Public ReadOnly Property EnrolledSites As List(Of PersonSettingsBySiteViewModel)
        Get
            Return _settingsBySite
        End Get
    End Property

    Public ReadOnly Property Photos As Valvivio.ValvivioImageList
        Get
            If _person Is Nothing Then Return Nothing
            Return _person.Photos
        End Get
    End Property

    ''' <summary>
    ''' Sorts each posted ID into a group by prefix. For example, "EnrolledSites[0].IsEnrolled" goes
    ''' to the site list, "CommonFields[2].Value" to the optional field list and "GivenName" to the
    ''' person list. The lists are appended to and not cleared, so IDs from an earlier assignment
    ''' remain.
    ''' </summary>
    Friend Property ChangedIDs As String()
        Get
            Return _changedIDs
        End Get
        Set(ByVal value As String())
            _changedIDs = value
            If _changedIDs IsNot Nothing Then
                For Each _changedID As String In _changedIDs
                    If _changedID.StartsWith("EnrolledSites") Then
                        _siteEnrollmentChangedIDs.Add(_changedID)
                    ElseIf _changedID.StartsWith("CommonFields") Then
                        _optionalFieldChangedIDs.Add(_changedID)
                    Else
                        _personChangedIDs.Add(_changedID)
                    End If
                Next
            Else 'Passing Nothing to this property is interpreted to mean "Do not apply any changes from the client."
                _changedIDs = New String() {}
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins the changed IDs with commas; for example {"GivenName", "Surname"} gives
    ''' "GivenName,Surname", and no IDs give an empty string.
    ''' </summary>
    Public ReadOnly Property ChangedIDStrings As String
        Get
            Dim result As New System.Text.StringBuilder
            If _changedIDs IsNot Nothing Then
                For i As Integer = 0 To _changedIDs.Length - 1
                    Dim current As String = _changedIDs(i)
                    result.Append(current)
                    If i < _changedIDs.Length - 1 Then result.Append(",")
                Next
            End If
            Return result.ToString
        End Get
    End Property

    Public ReadOnly Property PhotoIDs As List(Of Guid)
        Get
            Return _photoIDs
        End Get
    End Property

    Public Property AddedPhotoIDs As List(Of String)
        Get
            Return _addedPhotoIDs
        End Get
        Set(ByVal value As List(Of String))
            _addedPhotoIDs = value
        End Set
    End Property

    Public Property RemovedPhotoIDs As List(Of Guid)
        Get
            Return _removedPhotoIDs
        End Get
        Set(ByVal value As List(Of Guid))
            _removedPhotoIDs = value
        End Set
    End Property

    Public Property DefaultPhotoID As String
        Get
            Return _defaultPhotoID
        End Get
        Set(ByVal value As String)
            _defaultPhotoID = value
        End Set
    End Property

    ''' <summary>
    ''' Newest transactions come first; _transactions exists only after Person has been set.
    ''' </summary>
    Public ReadOnly Property Transactions As IEnumerable(Of Valvivio.Transaction)
        Get
            Return _transactions.OrderByDescending(Function(trans) trans.Date)
        End Get
    End Property

    Public ReadOnly Property Visits As IEnumerable(Of Valvivio.Visit)
        Get
            If _person IsNot Nothing Then
                ' Visits are grouped by status and, within each status, ordered by arrival.
                Return _person.Visits.OrderBy(Function(v) v.Status).ThenBy(Function(v) v.Arrival)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Returns False before a person is loaded and otherwise reports the person's own modified
    ''' flag.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            If _person Is Nothing Then Return False
            Return Person.WasModified
        End Get
    End Property

    Public Property Comment As String
        Get
            Return _comment
        End Get
        Set(ByVal value As String)
            _comment = value
        End Set
    End Property

    Public Property CustomUniqueIdentifier As String
        Get
            Return _customUniqueIdentifier
        End Get
        Set(ByVal value As String)
            _customUniqueIdentifier = value
        End Set
    End Property

    Public Property RefreshOnly As Boolean
        Get
            Return _refreshOnly
        End Get
        Set(ByVal value As Boolean)
            _refreshOnly = value
        End Set
    End Property

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Chooses the first tab the user's roles allow. View-Credentials wins over
    ''' View-OptionalFields, and general info is the fallback.
    ''' </summary>
    Public Sub New()

        If HttpContext.Current.User.IsInRole("View-Credentials") Then
            _selectedTab = "#credential-tab"
        ElseIf HttpContext.Current.User.IsInRole("View-OptionalFields") Then
            _selectedTab = "#optional-fields-tab"
        Else
            _selectedTab = "#general-info-tab"
        End If

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Writes accepted form values to the person and returns the errors, keyed by model property
    ''' path; an empty dictionary means no error was recorded. With no person set, it returns an
    ''' empty dictionary without changing anything. When the user has none of the qualifying roles,
    ''' it returns a single entry under the key "" with the NoEditPeople message.
    ''' </summary>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)

        Dim retValue As Dictionary(Of String, ValidationException) = New Dictionary(Of String, ValidationException)
        If _person Is Nothing Then
            'we shouldn't be attempting to change a person that hasn't been set.
        Else
            If HttpContext.Current.User.IsInRole("Edit-People") OrElse
               (_person.IsNew AndAlso HttpContext.Current.User.IsInRole("Add-People")) OrElse
               HttpContext.Current.User.IsInRole("Edit-OptionalFieldValues") OrElse
               ((HttpContext.Current.User.IsInRole("Add-PersonPhotos") Or HttpContext.Current.User.IsInRole("Delete-PersonPhotos")) AndAlso Not (HttpContext.Current.User.IsInRole("EditVisitorsOnly") And Not _person.Type.IsVisitor)) Then

                Dim newDefaultPhotoID As Guid
                ' A value that is not a Guid, such as the temporary file name of a newly added
                ' photo, also gives Guid.Empty, which later routes default photo handling to the
                ' added photos.
                If Not Guid.TryParse(_defaultPhotoID, newDefaultPhotoID) Then newDefaultPhotoID = Guid.Empty 'we need something here to guard against when no default photo has been set

                'update basic info and credential info if the person edit/add permission is granted.
                If HttpContext.Current.User.IsInRole("Edit-People") OrElse (_person.IsNew AndAlso HttpContext.Current.User.IsInRole("Add-People")) Then
                    ' Each person field below follows the same rule. When the posted value differs
                    ' from the person's and the client listed the field as changed, it is written
                    ' to the person. Otherwise the local value is reset to the person's, so the
                    ' form shows the stored value again. A ValidationException thrown by the
                    ' person's setter is recorded under the property name.
                    Try
                        If _person.Accessibility <> _accessibility Then
                            If _personChangedIDs.Contains("Accessibility") Then
                                _person.Accessibility = _accessibility
                            Else
                                _accessibility = _person.Accessibility
                            End If
                        End If
                    Catch ex As ValidationException
                        retValue.Add("Accessibility", ex)
                    End Try
                    Try
                        If _person.GivenName <> _givenName Then
                            'Do not perform work if incoming value has not changed from the current value.
                            If _personChangedIDs.Contains("GivenName") Then
                                'Only write the change to the person if the field has been marked as changed on the client.
                                _person.GivenName = _givenName
                            Else
                                'otherwise, prevent this change and "reset" _givenName to the current value.
                                _givenName = _person.GivenName
                            End If
                        End If
                    Catch ex As ValidationException
                        'we were unable to set the value of GivenName, bubble the exception up to the caller.
                        retValue.Add("GivenName", ex)
                    End Try
                    Try
                        If _person.IsActive <> _isActive Then
                            If _personChangedIDs.Contains("IsActive") Then
                                _person.IsActive = _isActive
                            Else
                                _isActive = _person.IsActive
                            End If
                        End If
                    Catch ex As ValidationException
                        retValue.Add("IsActive", ex)
                    End Try
                    Try
                        ' The middle name is compared only when MiddleNameEnabled is on; otherwise
                        ' the local value is left as posted and not written.
                        If Valvivio.ApplicationSettings.AppSettings.MiddleNameEnabled AndAlso _person.MiddleName <> _middleName Then
                            If _personChangedIDs.Contains("MiddleName") Then
                                _person.MiddleName = _middleName
                            Else
                                _middleName = _person.MiddleName
                            End If
                        End If
                    Catch ex As ValidationException
                        retValue.Add("MiddleName", ex)
                    End Try
                    Try
                        If _person.Surname <> _surname Then
                            If _personChangedIDs.Contains("Surname") Then
                                _person.Surname = _surname
                            Else
                                _surname = _person.Surname
                            End If
                        End If
                    Catch ex As ValidationException
                        retValue.Add("Surname", ex)
                    End Try
                    Try
                        If _person.Type <> _type Then
                            ' Either "Type" or "TypeID" counts as changed, since the form can set
                            ' the type through the TypeID setter. Reverting resets both _type and
                            ' _personTypeID.
                            If _personChangedIDs.Contains("Type") Or _personChangedIDs.Contains("TypeID") Then
                                _person.Type = _type
                            Else
                                _type = _person.Type
                                _personTypeID = _person.Type.ID
                            End If
                        End If
                    Catch ex As ValidationException
                        retValue.Add("Type", ex)
                    End Try
                    Try
                        If _person.Comment <> _comment Then
                            If _personChangedIDs.Contains("Comment") Then
                                _person.Comment = _comment
                            Else
                                _comment = _person.Comment
                            End If
                        End If
                    Catch ex As ValidationException
                        retValue.Add("Comment", ex)
                    End Try
                    Try
                        If _person.Email <> _email Then
                            If _personChangedIDs.Contains("Email") Then
                                _person.Email = _email
                            Else
                                _email = _person.Email
                            End If
                        End If
                    Catch ex As ValidationException
                        retValue.Add("Email", ex)
                    End Try
                    'ApplicationSetting could be turned off by another user since the original fetch took place
                    If Valvivio.ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
                        Try
                            If _person.CustomUniqueIdentifier <> CustomUniqueIdentifier Then
                                If _personChangedIDs.Contains("CustomUniqueIdentifier") Then
                                    _person.CustomUniqueIdentifier = CustomUniqueIdentifier
                                Else
                                    CustomUniqueIdentifier = _person.CustomUniqueIdentifier
                                End If
                            End If
                        Catch ex As ValidationException
                            retValue.Add("CustomUniqueIdentifier", ex)
                        Catch ex As ArgumentException
                            ' An ArgumentException from the identifier setter is wrapped so that
                            ' callers receive only ValidationException values.
                            retValue.Add("CustomUniqueIdentifier", New ValidationException(ex.Message, ex))
                        End Try
                    End If

                    'iterate through the enrolled sites for this person and their optional fields by site
                    For i As Integer = 0 To Me.EnrolledSites.Count - 1
                        ' Site errors are prefixed with the site's index; for example, key "X"
                        ' from the second site becomes "EnrolledSites[1].X". These site view
                        ' models are applied here only when the user may edit or add; the
                        ' optional-field branch below applies them otherwise, so they run at most
                        ' once per call.
                        Dim results As Dictionary(Of String, ValidationException) = Me.EnrolledSites(i).ApplyProperties()
                        If results.Count > 0 Then
                            For Each vResult As KeyValuePair(Of String, ValidationException) In results
                                retValue.Add($"EnrolledSites[{i.ToString()}].{vResult.Key}", vResult.Value)
                            Next
                        End If
                    Next

                    ' Selects an existing photo as default only when _defaultPhotoID parses to a
                    ' non-empty Guid different from the current default. A Guid not found among
                    ' the person's photos leaves the default unchanged.
                    If Not String.IsNullOrEmpty(_defaultPhotoID) AndAlso Not Object.Equals(newDefaultPhotoID, Guid.Empty) Then
                        If _person.DefaultPhoto Is Nothing OrElse (_person.DefaultPhoto IsNot Nothing AndAlso Not Object.Equals(_person.DefaultPhoto.ID, newDefaultPhotoID)) Then
                            Dim defaultPhoto As Valvivio.ValvivioImage = _person.Photos.FirstOrDefault(Function(x) Object.Equals(x.ID, newDefaultPhotoID))
                            If defaultPhoto IsNot Nothing Then _person.DefaultPhoto = defaultPhoto
                        End If
                    End If

                End If

                ' Removals run before additions. Removing needs Delete-PersonPhotos and adding
                ' Add-PersonPhotos.
                If (HttpContext.Current.User.IsInRole("Add-PersonPhotos") OrElse HttpContext.Current.User.IsInRole("Delete-PersonPhotos")) AndAlso Not (HttpContext.Current.User.IsInRole("EditVisitorsOnly") AndAlso Not _person.Type.IsVisitor) Then

                    'update photos if permission is granted.
                    _photoIDs.Clear()
                    ' Snapshot of the person's photo IDs, taken before removals and additions
                    ' change the collection.
                    _photoIDs.AddRange(_person.Photos.Select(Function(img) img.ID))

                    'remove any photos specified.
                    For Each removePhoto As Guid In _removedPhotoIDs
                        'Look through the list of photos that we have and delete any photos that match the removedPhotoID.
                        Dim photoToRemove As Valvivio.ValvivioImage = _person.Photos.FirstOrDefault(Function(x) Object.Equals(x.ID, removePhoto))
                        ' Each removal also needs Delete-PersonPhotos, and IDs not found among the
                        ' person's photos are ignored, so a user with only Add-PersonPhotos
                        ' removes nothing.
                        If photoToRemove IsNot Nothing AndAlso HttpContext.Current.User.IsInRole("Delete-PersonPhotos") Then _person.Photos.Remove(photoToRemove)
                    Next

                    'add any new photos specified.
                    For Each addedPhoto As String In _addedPhotoIDs.ToList
                        If HttpContext.Current.User.IsInRole("Add-PersonPhotos") AndAlso _addedPhotoIDs.Contains(addedPhoto) Then 'we just want to see if any of these can be saved right now.
                            Dim pPhoto As Valvivio.ValvivioImage = Nothing
                            'create a new valvivioimage.
                            Dim tempImageFolder As String = IO.Path.GetFullPath(HttpContext.Current.Server.MapPath("~/TempImages/"))
                            If Not tempImageFolder.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then tempImageFolder &= IO.Path.DirectorySeparatorChar
                            Dim tempImagePath As String = IO.Path.GetFullPath(IO.Path.Combine(tempImageFolder, addedPhoto))
                            If Not tempImagePath.StartsWith(tempImageFolder, StringComparison.OrdinalIgnoreCase) Then Continue For
                            Try
                                ' A failure to determine the image format is handled by the outer
                                ' Catch; the inner Catch handles only ValidationException from
                                ' loading and creating the photo.
                                Dim imageFormat As Imaging.ImageFormat = Global.AuroraWeb.AuroraWeb.PeopleController.GetImageFormat(tempImagePath)
                                Try
                                    Dim imgType As Valvivio.Enums.ImageExtension = Global.AuroraWeb.AuroraWeb.PeopleController.GetValvivioImageExtension(tempImagePath)
                                    'make a bitmap from that image path
                                    Using bmp As Bitmap = New Bitmap(tempImagePath)
                                        'actually set the data of the personimage from our final image file.
                                        Using ms As MemoryStream = New MemoryStream
                                            ' The temporary file is re-encoded in its detected
                                            ' format, and the resulting bytes become the new
                                            ' photo's data.
                                            bmp.Save(ms, imageFormat)
                                            pPhoto = _person.Photos.Create(ms.ToArray, Valvivio.Enums.ImageType.Photo, imgType, True)
                                        End Using
                                    End Using
                                Catch ex As ValidationException
                                    ' Only the first photo error is kept under "Photos", since the
                                    ' dictionary allows one entry per key.
                                    If Not retValue.ContainsKey("Photos") Then retValue.Add("Photos", ex)
                                End Try

                                'set the default photo if needed.
                                If Not String.IsNullOrEmpty(_defaultPhotoID) AndAlso Object.Equals(newDefaultPhotoID, Guid.Empty) AndAlso String.Compare(addedPhoto, _defaultPhotoID) = 0 Then
                                    If pPhoto IsNot Nothing Then
                                        _person.DefaultPhoto = pPhoto
                                        _defaultPhotoID = String.Empty
                                    End If
                                End If
                            Catch ex As Exception
                                'could not find an appropriate image format from the file extension name.
                                If Not retValue.ContainsKey("Photos") Then retValue.Add("Photos", New ValidationException(ex.Message))
                            End Try
                        End If
                    Next

                    ' Repeats the existing-photo default selection after the photo changes, so it
                    ' also applies when only photo roles, and not Edit-People or Add-People, let
                    ' the user in.
                    If Not String.IsNullOrEmpty(_defaultPhotoID) AndAlso Not Object.Equals(newDefaultPhotoID, Guid.Empty) Then
                        If _person.DefaultPhoto Is Nothing OrElse (_person.DefaultPhoto IsNot Nothing AndAlso Not Object.Equals(_person.DefaultPhoto.ID, newDefaultPhotoID)) Then
                            Dim defaultPhoto As Valvivio.ValvivioImage = _person.Photos.FirstOrDefault(Function(x) Object.Equals(x.ID, newDefaultPhotoID))
                            If defaultPhoto IsNot Nothing Then _person.DefaultPhoto = defaultPhoto
                        End If
                    End If

                End If

                ' Optional field errors are prefixed with the field's index in CommonFields, for
                ' example "CommonFields[0].Value".
                If HttpContext.Current.User.IsInRole("Edit-OptionalFieldValues") Then
                    'before checking our last chance at success, add any optional field collection exceptions to the list returned by this method.

                    For i As Integer = 0 To CommonFields.Count - 1
                        Dim results As Dictionary(Of String, ValidationException) = CommonFields(i).ApplyProperties()
                        If results.Count > 0 Then
                            For Each vResult As KeyValuePair(Of String, ValidationException) In results
                                retValue.Add($"CommonFields[{i.ToString()}].{vResult.Key}", vResult.Value)
                            Next
                        End If
                    Next

                    'iterate through the enrolled sites for this person and their optional fields by site
                    If Not (HttpContext.Current.User.IsInRole("Edit-People") OrElse (_person.IsNew AndAlso HttpContext.Current.User.IsInRole("Add-People"))) Then
                        For i As Integer = 0 To Me.EnrolledSites.Count - 1
                            Dim results As Dictionary(Of String, ValidationException) = Me.EnrolledSites(i).ApplyProperties()
                            If results.Count > 0 Then
                                For Each vResult As KeyValuePair(Of String, ValidationException) In results
                                    retValue.Add($"EnrolledSites[{i.ToString()}].{vResult.Key}", vResult.Value)
                                Next
                            End If
                        Next
                    End If

                    'Because there are child business objects here, we are just going to "Take a shot" at validating everything. This way any child business object exceptions can potentially be caught and registered as model errors.
                    'If there are no other errors that involve nested business objects, this will be our final chance to validate our entries.
                    Dim errors As List(Of Valvivio.ValvivioValidationError) = New List(Of Valvivio.ValvivioValidationError)
                    ' Maps business-object errors to model keys. Errors on the Person go to each
                    ' named property, and errors on a PersonOptionalField go to that field's
                    ' "CommonFields[i]" path. Errors on other object types are not added, and a
                    ' key that already holds an error keeps its first entry.
                    If Not _person.Validate(errors) Then
                        'scoop up any errors
                        For Each ex As Valvivio.ValvivioValidationError In errors
                            Dim exInstanceType As Type = ex.Instance.GetType
                            If exInstanceType Is GetType(Valvivio.Person) Then
                                ' The message is prefixed with the person's ToString so that the
                                ' person involved is named in the error text.
                                Dim responseVex As ValidationException = New ValidationException($"{CType(ex.Instance, Valvivio.Person).ToString} {ex.ErrorMessage}")
                                For j As Integer = 0 To ex.PropertyNames.Count - 1
                                    Dim propertyName As String = ex.PropertyNames(j)
                                    If Not retValue.ContainsKey(propertyName) Then
                                        retValue.Add(propertyName, responseVex)
                                    End If
                                Next
                            ElseIf exInstanceType Is GetType(Valvivio.PersonOptionalField) Then
                                ' The index counts every CommonFields entry, including
                                ' placeholders without a PersonOptionalField, so it matches the
                                ' index the form binds to.
                                Dim instanceIndex As Integer = -1
                                For Each pofvm In Me.CommonFields
                                    instanceIndex += 1
                                    If pofvm.PersonOptionalField IsNot Nothing AndAlso pofvm.PersonOptionalField.Equals(CType(ex.Instance, Valvivio.PersonOptionalField)) Then
                                        For j As Integer = 0 To ex.PropertyNames.Count - 1
                                            Dim fullPropertyName As String = $"CommonFields[{instanceIndex}].{ex.PropertyNames(j)}"
                                            If Not retValue.ContainsKey(fullPropertyName) Then
                                                retValue.Add(fullPropertyName, New ValidationException(ex.ErrorMessage))
                                            End If
                                        Next
                                        'we found our matching optional field; stop searching for its parent.
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If

                End If
            Else
                ' An empty key makes this a model-level error not tied to a single field.
                retValue.Add("", New ValidationException(Global.AuroraWeb.HtmlHelpers.AuroraWebExtensions.RetrieveResource("NoEditPeople")))
            End If
        End If

        Return retValue

    End Function

    ''' <summary>
    ''' Returns the name copied when the person was loaded, or Nothing before then.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Resets pending photo work and the raw changed IDs; the per-group lists filled by the
    ''' ChangedIDs setter are not cleared here.
    ''' </summary>
    Public Sub CleanUp()
        CleanUpPhotos()
        _changedIDs = New String() {}
    End Sub

    ''' <summary>
    ''' The pending photo lists are cleared even without a person; temporary files are removed only
    ''' when a person is set.
    ''' </summary>
    Private Sub CleanUpPhotos()

        Me.AddedPhotoIDs.Clear()
        Me.RemovedPhotoIDs.Clear()

        If _person IsNot Nothing Then
            ' Temporary photos are grouped by the signed-in user and the person ID. The cast
            ' requires the current user to be a ValvivioPrincipal.
            Dim tUserID As String = CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).ID.ToString
            ' Uses the ID copied when the person was loaded, so files are found under the same
            ' person key they were grouped by.
            Dim tPersonID As String = _id.ToString
            Utils.CleanUpPersonPhotos(tUserID, tPersonID)
        End If

    End Sub

#End Region

End Class
#End Region
