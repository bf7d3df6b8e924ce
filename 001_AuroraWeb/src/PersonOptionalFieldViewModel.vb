' Holds one person's value for one optional field, either common or tied to a site, and writes it
' back to the matching PersonOptionalField record. Each part can be given as an object or as a
' bare ID; setting PersonOptionalField fills all the others from the record. ApplyProperties
' resolves missing objects from their IDs, then finds or creates the record. After that it stores,
' removes or reloads the value, depending on WasChanged and whether Value is empty. Validation
' errors raised while storing come back under the key "Value"; an empty dictionary means none were
' caught.
Imports Valvivio
Imports System.Web
Imports System.ComponentModel.DataAnnotations

Public Class PersonOptionalFieldViewModel

#Region "Private Variables"

    Private _person As Person = Nothing
    Private _personID As Guid = Guid.Empty
    Private _optionalField As OptionalField
    Private _optionalFieldID As Guid = Guid.Empty
    Private _site As Site
    Private _siteID As Guid = Guid.Empty
    Private _value As String
    Private _personOptionalField As PersonOptionalField
    Private _WasChanged As Boolean

#End Region

#Region "Public Properties"

    Public Property WasChanged() As Boolean
        Get
            Return _WasChanged
        End Get
        Set(ByVal value As Boolean)
            _WasChanged = value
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

    ''' <summary>
    ''' Setting only the ID leaves _person untouched; ApplyProperties looks the person up from the
    ''' ID only when _person is Nothing.
    ''' </summary>
    Public Property PersonID As Guid
        Get
            Return _personID
        End Get
        Set(value As Guid)
            _personID = value
        End Set
    End Property

    Public Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
        Set(value As OptionalField)
            _optionalField = value
            If _optionalField IsNot Nothing Then
                _optionalFieldID = _optionalField.ID
            Else
                _optionalFieldID = Guid.Empty
            End If
        End Set
    End Property

    Public Property OptionalFieldID As Guid
        Get
            Return _optionalFieldID
        End Get
        Set(value As Guid)
            _optionalFieldID = value
        End Set
    End Property

    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
        End Set
    End Property

    Public Property SiteID As Guid
        Get
            Return _siteID
        End Get
        Set(value As Guid)
            _siteID = value
        End Set
    End Property

    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthValue")> _
    Public Property Value As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value
        End Set
    End Property

    Public Property PersonOptionalField As PersonOptionalField
        Get
            Return _personOptionalField
        End Get
        Set(value As PersonOptionalField)
            _personOptionalField = value
            If _personOptionalField IsNot Nothing Then
                _person = _personOptionalField.Person
                _personID = _personOptionalField.Person.ID
                _optionalField = _personOptionalField.OptionalField
                _optionalFieldID = _personOptionalField.OptionalField.ID
                ' When the record has no site, _site and _siteID keep whatever they held before.
                If _personOptionalField.Site IsNot Nothing Then
                    _site = _personOptionalField.Site
                    _siteID = _personOptionalField.Site.ID
                End If
                _value = _personOptionalField.Value
            Else
                _person = Nothing
                _personID = Guid.Empty
                _optionalField = Nothing
                _optionalFieldID = Guid.Empty
                _site = Nothing
                _siteID = Guid.Empty
                _value = String.Empty
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
    End Sub

    Public Sub New(pOptField As PersonOptionalField)
        ' Assigning through the property fills the person, field, site and value from the record.
        PersonOptionalField = pOptField
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Uses data properties to set this model's properties
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
        Dim result As New Dictionary(Of String, ValidationException)

        ' Users outside this role get an empty dictionary, and nothing is looked up or written.
        If HttpContext.Current.User.IsInRole("Edit-OptionalFieldValues") Then
            Dim siteSetting As PersonSettingsBySite = Nothing

            ' A lookup runs only when the object is missing and its ID is not empty. An ID with no
            ' match leaves the object as Nothing.
            If _person Is Nothing And Not _personID.Equals(Guid.Empty) Then _person = DirectCast(HttpContext.Current.User, ValvivioPrincipal).People.FirstOrDefault(Function(x) x.ID.Equals(_personID))
            If _site Is Nothing And Not _siteID.Equals(Guid.Empty) Then _site = DirectCast(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_siteID))
            ' The site setting is found only when the person is enrolled at the site.
            If _site IsNot Nothing AndAlso _person IsNot Nothing Then
                ' A site setting is found only when the person is enrolled at the site. Common
                ' fields are used below only when no site is set.
                siteSetting = _person.EnrolledSites.FirstOrDefault(Function(x) x.Site = Site)
            End If

            ' Whether a site is set decides the source: without one the field comes from the
            ' common optional fields, with one from the site optional fields.
            If _optionalField Is Nothing And Not _optionalFieldID.Equals(Guid.Empty) Then
                If _site Is Nothing Then
                    _optionalField = ApplicationSettings.CommonOptionalFields.FirstOrDefault(Function(x) x.ID.Equals(_optionalFieldID))
                Else
                    _optionalField = ApplicationSettings.SiteOptionalFields.FirstOrDefault(Function(x) x.ID.Equals(_optionalFieldID))
                End If

            End If

            ' The record is searched for only when the person is known and no record is held yet.
            ' With a site set but no enrollment, siteSetting is Nothing, so the record stays
            ' Nothing.
            If _person IsNot Nothing AndAlso _personOptionalField Is Nothing Then 'if that's the case, try to get it
                If _site Is Nothing Then
                    _personOptionalField = _person.CommonFields.FirstOrDefault(Function(x) x.OptionalField.ID.Equals(_optionalFieldID))
                ElseIf siteSetting IsNot Nothing Then
                    _personOptionalField = siteSetting.SiteFields.FirstOrDefault(Function(x) x.OptionalField.ID.Equals(_optionalFieldID))
                End If

                ' A record is created only for an intended, non-empty change. In the site-set but
                ' not-enrolled case, neither branch creates one. An unchanged, non-empty Value is
                ' cleared so that the stored value is loaded below instead.
                If _WasChanged AndAlso Not String.IsNullOrEmpty(Value) Then 'and if it's not there and change of value intended, then create an record
                    If siteSetting Is Nothing Then
                        If _personOptionalField Is Nothing AndAlso _site Is Nothing Then
                            _personOptionalField = _person.CommonFields.Create(_optionalField)
                        End If
                    ElseIf _personOptionalField Is Nothing Then
                        _personOptionalField = siteSetting.SiteFields.Create(_optionalField)
                    End If
                ElseIf Not _WasChanged AndAlso Not String.IsNullOrEmpty(Value) Then
                    Value = String.Empty
                End If
            End If

            ' Three cases follow. A non-empty Value is written when WasChanged is set, and
            ' otherwise replaced by the stored value. An empty Value with WasChanged set removes
            ' the record. An empty, unchanged Value is filled from the record.
            If _personOptionalField IsNot Nothing Then
                If Not String.IsNullOrEmpty(Value) Then
                    Try
                        ' Only a differing value is written. For example, with WasChanged True,
                        ' Value "A" and stored "B", the record gets "A"; with WasChanged False,
                        ' Value becomes "B". A ValidationException from the record is collected
                        ' under "Value", and any other exception propagates.
                        If Not _personOptionalField.Value = Value Then
                            If _WasChanged Then
                                _personOptionalField.Value = Value
                            Else
                                Value = _personOptionalField.Value
                            End If
                        End If
                    Catch vex As ValidationException
                        result.Add("Value", vex)
                    End Try

                ElseIf _WasChanged Then
                    ' The record is removed from the common fields when no site setting was found,
                    ' and from that site's fields otherwise.
                    If siteSetting Is Nothing Then
                        _person.CommonFields.Remove(_personOptionalField)
                    Else
                        siteSetting.SiteFields.Remove(_personOptionalField)
                    End If
                ElseIf Not _WasChanged And _personOptionalField.Value IsNot Nothing Then
                    Value = _personOptionalField.Value
                End If

            End If

        End If
        Return result
    End Function

#End Region

End Class
