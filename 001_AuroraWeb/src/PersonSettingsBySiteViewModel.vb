' Edits one person's enrollment in one site: whether they are enrolled, their intrusion user
' number, and the values of that site's optional fields. Assigning PersonSettingsBySite or Site
' builds SiteFields, which has one PersonOptionalFieldViewModel per site field: stored values plus
' blanks for fields the person has no value for, sorted by field name. After the posted form is
' bound, ApplyProperties writes changes back to the domain person according to the current user's
' roles and collects validation errors keyed for the view. WasChanged decides whether
' ApplyProperties pushes form state into the domain or resets form state from it.
Imports System.Web
Imports Valvivio

Public Class PersonSettingsBySiteViewModel
    ''' <summary>
    ''' Set to True by the PersonSettingsBySite setter whenever settings exist; ApplyProperties
    ''' treats it as the requested enrollment state.
    ''' </summary>
    Public Property IsEnrolledInSite As Boolean = False
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so a view model with no site can still be
    ''' enumerated.
    ''' </summary>
    Private _siteFields As List(Of PersonOptionalFieldViewModel) = New List(Of PersonOptionalFieldViewModel)()
    Public ReadOnly Property SiteFields() As List(Of PersonOptionalFieldViewModel)
        Get
            Return _siteFields
        End Get
    End Property
    Private _personSettingsBySite As Valvivio.PersonSettingsBySite
    Public Property PersonSettingsBySite() As Valvivio.PersonSettingsBySite
        Get
            Return _personSettingsBySite
        End Get
        Set(ByVal value As Valvivio.PersonSettingsBySite)
            _personSettingsBySite = value

            ' Nothing leaves person, site and fields as they were; non-Nothing settings must carry
            ' a Site, because its ID is read right away.
            If _personSettingsBySite IsNot Nothing Then
                _isEnrolledInSite = True
                _person = _personSettingsBySite.Person
                _site = _personSettingsBySite.Site
                _siteID = _site.ID

                _intrusionUser = _personSettingsBySite.IntrusionUser

                Dim personSettings As New List(Of PersonOptionalFieldViewModel)()

                ' Stored values come first, then one blank view model per site field with no
                ' value, matched by OptionalField.ID; e.g. fields B, A and C with a stored value
                ' only for C gives C, B, A, which is sorted to A, B, C.
                For Each opf As Valvivio.PersonOptionalField In _personSettingsBySite.SiteFields
                    personSettings.Add(New PersonOptionalFieldViewModel(opf))
                Next

                For Each osf As Valvivio.OptionalField In _site.OptionalFields
                    If _personSettingsBySite.SiteFields.FirstOrDefault(Function(x) x.OptionalField.ID = osf.ID) Is Nothing Then
                        personSettings.Add(New PersonOptionalFieldViewModel() With {
                           .Site = _site,
                           .Person = _person,
                           .OptionalField = osf
                       })
                    End If
                Next

                _siteFields = personSettings.OrderBy(Function(x) x.OptionalField.Name).ToList()
            End If
        End Set
    End Property

    Private _person As Valvivio.Person
    Public Property Person() As Valvivio.Person
        Get
            Return _person
        End Get
        Set(ByVal value As Valvivio.Person)
            _person = value
        End Set
    End Property

    Private _site As Valvivio.Site
    Public Property Site() As Valvivio.Site
        Get
            Return _site
        End Get
        Set(ByVal value As Valvivio.Site)
            _site = value

            ' Rebuilds SiteFields the same way; when no settings are held, every site field gets a
            ' blank view model.
            If _site IsNot Nothing Then
                _siteID = _site.ID

                Dim personSettings As New List(Of PersonOptionalFieldViewModel)()

                If _personSettingsBySite IsNot Nothing Then
                    For Each opf As Valvivio.PersonOptionalField In _personSettingsBySite.SiteFields
                        personSettings.Add(New PersonOptionalFieldViewModel(opf))
                    Next
                End If
                For Each osf As Valvivio.OptionalField In _site.OptionalFields
                    If _personSettingsBySite Is Nothing OrElse _personSettingsBySite.SiteFields.FirstOrDefault(Function(x) x.OptionalField.ID = osf.ID) Is Nothing Then
                        personSettings.Add(New PersonOptionalFieldViewModel() With {
                                       .Site = _site,
                                       .Person = _person,
                                       .OptionalField = osf
                                   })

                        _siteFields = personSettings.OrderBy(Function(x) x.OptionalField.Name).ToList()
                    End If
                Next

                _siteFields = personSettings.OrderBy(Function(x) x.OptionalField.Name).ToList()
            End If
        End Set
    End Property

    Private _siteID As Guid
    Public Property SiteID() As Guid
        Get
            Return _siteID
        End Get
        Set(ByVal id As Guid)
            _siteID = id
            ' The site is resolved from the signed-in user's sites only when the ID differs from
            ' the current site. The field is set directly, so SiteFields is not rebuilt. An ID the
            ' user has no site for leaves Site as Nothing. The current user must be a
            ' ValvivioPrincipal, or the cast throws.
            If _site Is Nothing OrElse _site.ID <> _siteID Then
                _site = CType(HttpContext.Current.User, Valvivio.ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = id)
            End If
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal personSetting As Valvivio.PersonSettingsBySite)
        ' Goes through the property setter, so enrollment state, site and SiteFields are set up at
        ' construction.
        PersonSettingsBySite = personSetting
    End Sub
    ''' <summary>
    ''' Chooses the direction in ApplyProperties: True pushes IsEnrolledInSite and IntrusionUser
    ''' into the domain, False overwrites them from the domain.
    ''' </summary>
    Friend Property WasChanged As Boolean
    Public Property IntrusionUser As Integer

    Public Function ApplyProperties() As Dictionary(Of String, ComponentModel.DataAnnotations.ValidationException)
        ' Errors are keyed by model property name and an empty result means every change applied;
        ' each failure is logged, and only the first error per key is kept.
        Dim validationErrors As New Dictionary(Of String, ComponentModel.DataAnnotations.ValidationException)

        ' Enrollment and intrusion changes need Edit-People, or Add-People while the person is
        ' still new; the Add-People route also needs existing settings, because it reads their
        ' Person.
        If HttpContext.Current.User.IsInRole("Edit-People") OrElse
            (_personSettingsBySite IsNot Nothing AndAlso
            _personSettingsBySite.Person.IsNew AndAlso
            HttpContext.Current.User.IsInRole("Add-People")) Then
            ' Enrolls only when asked to and not yet enrolled, then fetches the new settings by
            ' site ID so the optional-field pass below writes against them.
            If WasChanged AndAlso _person IsNot Nothing AndAlso IsEnrolledInSite AndAlso Not _person.HasSettingsForSite(Site) Then
                Try
                    _person.EnrollInSite(Site)
                    _personSettingsBySite = _person.EnrolledSites.FirstOrDefault(Function(x) x.Site IsNot Nothing AndAlso x.Site.ID = _siteID)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    If Not validationErrors.ContainsKey("Person") Then
                        validationErrors.Add("Person", New ComponentModel.DataAnnotations.ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("UnableToAddPersonToSite")))
                        ErrorManagement.LogError(String.Format("Unable to add the person to the site. {0} {1} ", Environment.NewLine, ex.Message))
                    End If
                End Try
            ElseIf (Not WasChanged) AndAlso _person IsNot Nothing AndAlso IsEnrolledInSite AndAlso Not _person.HasSettingsForSite(Site) Then
                ' The form is unchanged but claims an enrollment the domain lacks, so the flag is
                ' reset to match the domain.
                IsEnrolledInSite = False
            End If

            If WasChanged AndAlso _person IsNot Nothing AndAlso Not IsEnrolledInSite AndAlso _person.HasSettingsForSite(Site) Then
                Try
                    _person.RemoveFromSite(Site)
                    ' Clearing the settings sends the optional-field pass below into its blanking
                    ' branch.
                    _personSettingsBySite = Nothing
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    If Not validationErrors.ContainsKey("Person") Then
                        validationErrors.Add("Person", New ComponentModel.DataAnnotations.ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("UnableToRemovePersonFromSite")))
                        ErrorManagement.LogError(String.Format("Unable to remove the person from the site. {0} {1} ", Environment.NewLine, ex.Message))
                    End If
                End Try
            ElseIf (Not WasChanged) AndAlso _person IsNot Nothing AndAlso Not IsEnrolledInSite AndAlso _person.HasSettingsForSite(Site) Then
                ' Mirror of the enrollment case: an unchanged form is brought back in line with
                ' the domain's existing enrollment.
                IsEnrolledInSite = True
            End If

            ' Acts only when the two numbers differ; WasChanged decides which side wins.
            If _personSettingsBySite IsNot Nothing AndAlso _personSettingsBySite.IntrusionUser <> IntrusionUser Then
                Try
                    If WasChanged Then
                        _personSettingsBySite.IntrusionUser = IntrusionUser
                    Else
                        IntrusionUser = _personSettingsBySite.IntrusionUser
                    End If
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    If Not validationErrors.ContainsKey("IntrusionUser") Then
                        validationErrors.Add("IntrusionUser", New ComponentModel.DataAnnotations.ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("UnableToSetIntrusionuser")))
                        ErrorManagement.LogError(String.Format("Unable set intrusion user. {0} {1} ", Environment.NewLine, ex.Message))
                    End If
                End Try
            End If
        End If
        ' Field values depend on their own role, separate from the enrollment roles above, and
        ' they run after enrollment so they see its result.
        If HttpContext.Current.User.IsInRole("Edit-OptionalFieldValues") Then
            If _personSettingsBySite IsNot Nothing AndAlso _siteFields IsNot Nothing Then
                For i As Integer = 0 To SiteFields.Count - 1
                    Dim propertyFieldValidationErrors As Dictionary(Of String, ComponentModel.DataAnnotations.ValidationException) = SiteFields(i).ApplyProperties()
                    If propertyFieldValidationErrors.Count > 0 Then
                        For Each propertyFieldValidationError As KeyValuePair(Of String, ComponentModel.DataAnnotations.ValidationException) In propertyFieldValidationErrors
                            ' Keys follow the view's indexed field names; e.g. field 2 with error
                            ' key Value becomes SiteFields[2].Value.
                            Dim key As String = String.Format("SiteFields[{0}].{1}", i.ToString(), propertyFieldValidationError.Key)
                            If Not validationErrors.ContainsKey(key) Then
                                validationErrors.Add(key, propertyFieldValidationError.Value)
                            End If
                        Next
                    End If
                Next
            ElseIf _siteFields IsNot Nothing Then
                For i As Integer = 0 To SiteFields.Count - 1
                    Dim optionalFieldValue As PersonOptionalFieldViewModel = SiteFields(i)
                    ' With no settings held, each field's value is set to empty before its
                    ' ApplyProperties runs.
                    optionalFieldValue.Value = String.Empty
                    Dim propertyFieldValidationErrors As Dictionary(Of String, ComponentModel.DataAnnotations.ValidationException) = optionalFieldValue.ApplyProperties()
                    If propertyFieldValidationErrors.Count > 0 Then
                        For Each propertyFieldValidationError As KeyValuePair(Of String, ComponentModel.DataAnnotations.ValidationException) In propertyFieldValidationErrors
                            Dim key As String = String.Format("SiteFields[{0}].{1}", i.ToString(), propertyFieldValidationError.Key)
                            If Not validationErrors.ContainsKey(key) Then
                                validationErrors.Add(key, propertyFieldValidationError.Value)
                            End If
                        Next
                    End If
                Next
            End If
        End If
        Return validationErrors
    End Function
End Class
