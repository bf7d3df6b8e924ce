' Holds the person search form's state and forwards nearly every field to one
' Valvivio.PersonSearchCriteria, which is created on first read, so binding this object fills in
' the criteria the search runs on. ShowImages and the option lists stay local. Expiry dates and
' times are kept in separate local fields and merged: each date or time setter builds a DateTime
' from the stored date and the stored time and writes it to the criteria, so the form can post
' date and time in either order. PersonTypeID turns a bound ID into a PersonType taken from
' application settings.
Imports System.ComponentModel.DataAnnotations

Public Class PersonSearchCriteriaViewModel

#Region "Properties"
    Private _ShowImages As Boolean
    ''' <summary>
    ''' Reads through the PersonSearchCriteria property, so even the first access creates the
    ''' criteria object rather than failing on Nothing.
    ''' </summary>
    Public Property IncludeDeletedPeople As Boolean
        Get
            Return PersonSearchCriteria.IncludeDeletedPeople
        End Get
        Set(value As Boolean)
            PersonSearchCriteria.IncludeDeletedPeople = value
        End Set
    End Property
    ''' <summary>
    ''' This flag is not forwarded to the criteria, so assigning a new PersonSearchCriteria leaves
    ''' it unchanged.
    ''' </summary>
    Public Property ShowImages() As Boolean
        Get
            Return _ShowImages
        End Get
        Set(ByVal value As Boolean)
            _ShowImages = value
        End Set
    End Property
    Private _personSearchCriteria As Valvivio.PersonSearchCriteria
    ''' <summary>
    ''' The object is created on the first get, so every forwarding property can read or write
    ''' without a null check; assigning Nothing makes the next read create a fresh, empty criteria.
    ''' </summary>
    Public Property PersonSearchCriteria() As Valvivio.PersonSearchCriteria
        Get
            If _personSearchCriteria Is Nothing Then
                _personSearchCriteria = New Valvivio.PersonSearchCriteria()
            End If
            Return _personSearchCriteria
        End Get
        Set(ByVal value As Valvivio.PersonSearchCriteria)
            _personSearchCriteria = value
        End Set
    End Property

    Public Property WorkingSite As Valvivio.Site
        Get
            Return PersonSearchCriteria.WorkingSite
        End Get
        Set(ByVal value As Valvivio.Site)
            PersonSearchCriteria.WorkingSite = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return PersonSearchCriteria.Name
        End Get
        Set(ByVal value As String)
            PersonSearchCriteria.Name = value
        End Set
    End Property
    Public Property CardNumber As String
        Get
            Return PersonSearchCriteria.CardNumber
        End Get
        Set(ByVal value As String)
            PersonSearchCriteria.CardNumber = value
        End Set
    End Property
    Public Property GroupName As String
        Get
            Return PersonSearchCriteria.GroupName
        End Get
        Set(ByVal value As String)
            PersonSearchCriteria.GroupName = value
        End Set
    End Property
    Public Property OptionalField As String
        Get
            Return PersonSearchCriteria.OptionalField
        End Get
        Set(value As String)
            PersonSearchCriteria.OptionalField = value
        End Set
    End Property
    Public Property SiteName() As String
        Get
            Return PersonSearchCriteria.SiteName
        End Get
        Set(ByVal value As String)
            PersonSearchCriteria.SiteName = value
        End Set
    End Property
    Public Property PersonType As Valvivio.PersonType
        Get
            Return PersonSearchCriteria.PersonType
        End Get
        Set(value As Valvivio.PersonType)
            PersonSearchCriteria.PersonType = value
        End Set
    End Property
    Public Property PersonTypeID As Guid
        Get
            ' Returns Guid.Empty when no person type is chosen, so a bound field shows empty
            ' instead of failing on Nothing.
            Dim ptID As Guid = Guid.Empty
            If PersonSearchCriteria.PersonType IsNot Nothing Then
                ptID = PersonSearchCriteria.PersonType.ID
            End If
            Return ptID
        End Get
        Set
            ' An ID that matches none of the configured person types yields Nothing, which clears
            ' the criteria's PersonType; if IDs repeat, the first match wins.
            Dim ptype As Valvivio.PersonType = Valvivio.ApplicationSettings.PersonTypes.FirstOrDefault(Function(x) x.ID.Equals(value))
            PersonType = ptype
        End Set
    End Property
    Public Property VisitType() As System.Nullable(Of Valvivio.Enums.VisitStatus)
        Get
            Return PersonSearchCriteria.VisitType
        End Get
        Set(ByVal value As System.Nullable(Of Valvivio.Enums.VisitStatus))
            PersonSearchCriteria.VisitType = value
        End Set
    End Property
    Public Property TodaysVisitsOnly() As Boolean
        Get
            Return PersonSearchCriteria.TodaysVisitsOnly
        End Get
        Set(value As Boolean)
            PersonSearchCriteria.TodaysVisitsOnly = value
        End Set
    End Property
    Public Property CustomPersonIdentifier As String
        Get
            Return PersonSearchCriteria.CustomPersonIdentifier
        End Get
        Set(value As String)
            PersonSearchCriteria.CustomPersonIdentifier = value
        End Set
    End Property
    Public ReadOnly Property CustomPersonIdeitiferLabel As String
        Get
            ' Returns String.Empty unless the custom identifier setting is enabled, in which case
            ' it returns that setting's configured name.
            Dim retVal As String = String.Empty
            If Valvivio.ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
                retVal = Valvivio.ApplicationSettings.AppSettings.CustomPersonIdentifier.Name
            End If
            Return retVal
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub

#End Region

#Region "PersonSearchCriteria Properties"

    Private _expiryStart As System.Nullable(Of DateTime)
    Private _expiryEnd As System.Nullable(Of DateTime)

#Region "ExpiryStartDate"

    ''' <summary>
    ''' Holds the date merged with the current start time; the getter returns this field, not the
    ''' criteria's value, so a PersonSearchCriteria assigned later does not change what
    ''' ExpiryStartDate reports.
    ''' </summary>
    Private _expiryStartDate As System.Nullable(Of DateTime)
    <System.ComponentModel.DataAnnotations.DisplayFormat(DataFormatString:="{0:MM/dd/yyyy}", ApplyFormatInEditMode:=True)>
    <DataType(DataType.DateTime)>
    Public Property ExpiryStartDate As DateTime?
        Get
            Return _expiryStartDate
        End Get
        Set(ByVal value As DateTime?)
            _expiryStartDate = value
            ' The incoming time of day is thrown away and replaced by the stored start time, which
            ' defaults to midnight; e.g. a posted date at 09:15 with a stored start time of 14:30
            ' becomes that day at 14:30:00, milliseconds zero.
            If _expiryStartDate.HasValue Then
                If Not _expiryStartTime.HasValue Then
                    _expiryStartTime = New TimeSpan(0, 0, 0)
                End If
                _expiryStartDate = New DateTime(_expiryStartDate.Value.Year, _expiryStartDate.Value.Month, _expiryStartDate.Value.Day, _expiryStartTime.Value.Hours, _expiryStartTime.Value.Minutes, _expiryStartTime.Value.Seconds, 0)
            End If
            ' Runs even when value is Nothing, so clearing the date also clears the criteria's
            ' start bound.
            PersonSearchCriteria.ExpiryStartDate = _expiryStartDate
        End Set
    End Property

#End Region

#Region "ExpiryEndDate"


    Private _expiryEndDate As System.Nullable(Of DateTime)
    <System.ComponentModel.DataAnnotations.DisplayFormat(DataFormatString:="{0:MM/dd/yyyy}", ApplyFormatInEditMode:=True)>
    <DataType(DataType.DateTime)>
    Public Property ExpiryEndDate As DateTime?
        Get
            Return _expiryEndDate
        End Get
        Set(ByVal value As DateTime?)
            _expiryEndDate = value
            ' Same merge as the start date: the day comes from value, and hours, minutes and
            ' seconds come from the stored end time, with midnight when none is set.
            If _expiryEndDate.HasValue Then
                If Not _expiryEndTime.HasValue Then
                    _expiryEndTime = New TimeSpan(0, 0, 0, 0)
                End If
                _expiryEndDate = New DateTime(_expiryEndDate.Value.Year, _expiryEndDate.Value.Month, _expiryEndDate.Value.Day, _expiryEndTime.Value.Hours, _expiryEndTime.Value.Minutes, _expiryEndTime.Value.Seconds, 0)
            End If
            PersonSearchCriteria.ExpiryEndDate = _expiryEndDate
        End Set
    End Property

#End Region

#Region "ExpiryStartTime"

    Private _expiryStartTime As System.Nullable(Of TimeSpan)
    <System.ComponentModel.DataAnnotations.DisplayFormat(DataFormatString:="{0:hh\:mm}", ApplyFormatInEditMode:=True)>
    <DataType(DataType.Time)>
    Public Property ExpiryStartTime As TimeSpan?
        Get
            ' Never returns Nothing: an unset time is stored as 00:00 on first read, and that
            ' stored value is also what the date setters merge with.
            If Not _expiryStartTime.HasValue Then
                _expiryStartTime = New TimeSpan(0, 0, 0)
            End If
            Return _expiryStartTime
        End Get
        Set(ByVal value As TimeSpan?)
            ' A Nothing value becomes 00:00 and seconds are always dropped, so 14:30:45 is kept as
            ' 14:30; the Days part stays in the TimeSpan but never reaches the DateTime below.
            _expiryStartTime = New TimeSpan(If(value Is Nothing, New TimeSpan().Days, value.Value.Days), If(value Is Nothing, New TimeSpan().Hours, value.Value.Hours), If(value Is Nothing, New TimeSpan().Minutes, value.Value.Minutes), 0) '' update time
            If _expiryStartTime.HasValue AndAlso _expiryStartDate.HasValue Then   '' if expire start time and expire start date have values then updage datetime object ExpiryStartDate
                _expiryStartDate = New DateTime(_expiryStartDate.Value.Year, _expiryStartDate.Value.Month, _expiryStartDate.Value.Day, _expiryStartTime.Value.Hours, _expiryStartTime.Value.Minutes, _expiryStartTime.Value.Seconds, 0)
            End If
            ' With no date set, the criteria receives Nothing and the time waits in the field
            ' until a date arrives.
            PersonSearchCriteria.ExpiryStartDate = _expiryStartDate
        End Set
    End Property
#End Region

#Region "ExpiryEndTime"

    Private _expiryEndTime As System.Nullable(Of TimeSpan)
    <System.ComponentModel.DataAnnotations.DisplayFormat(DataFormatString:="{0:hh\:mm}", ApplyFormatInEditMode:=True)>
    <DataType(DataType.Time)>
    Public Property ExpiryEndTime As TimeSpan?
        Get
            If Not _expiryEndTime.HasValue Then
                _expiryEndTime = New TimeSpan(0, 0, 0)
            End If
            Return _expiryEndTime
        End Get
        Set(ByVal value As TimeSpan?)
            ' Same normalisation as the start time: Nothing becomes midnight and seconds are
            ' dropped, so an end time of 23:59:59 filters up to 23:59:00.
            _expiryEndTime = New TimeSpan(If(value Is Nothing, New TimeSpan().Days, value.Value.Days), If(value Is Nothing, New TimeSpan().Hours, value.Value.Hours), If(value Is Nothing, New TimeSpan().Minutes, value.Value.Minutes), 0) '' update time
            If _expiryEndTime.HasValue AndAlso _expiryEndDate.HasValue Then   '' if expire end time and expire end date have values then update datetime object ExpiryEndDate
                _expiryEndDate = New DateTime(_expiryEndDate.Value.Year, _expiryEndDate.Value.Month, _expiryEndDate.Value.Day, _expiryEndTime.Value.Hours, _expiryEndTime.Value.Minutes, _expiryEndTime.Value.Seconds, 0)
            End If
            ' The end bound only holds a value once an end date has been set, whichever of date
            ' and time was bound first.
            PersonSearchCriteria.ExpiryEndDate = _expiryEndDate
        End Set
    End Property
#End Region

#End Region

#Region "ActiveType"

    ReadOnly Property ActiveTypeOptions As List(Of Valvivio.Enums.ActiveType)
        Get
            ' Builds a new list on each read, so a caller that changes it does not affect later
            ' reads.
            Return New List(Of Valvivio.Enums.ActiveType)({Valvivio.Enums.ActiveType.Any, Valvivio.Enums.ActiveType.Active, Valvivio.Enums.ActiveType.Inactive})
        End Get

    End Property

    Property ActiveType() As System.Nullable(Of Valvivio.Enums.ActiveType)
        Get
            Return PersonSearchCriteria.AnyActiveType
        End Get
        Set(ByVal value As System.Nullable(Of Valvivio.Enums.ActiveType))
            PersonSearchCriteria.AnyActiveType = value
        End Set
    End Property
#End Region

#Region "Sorting"

    Public Property SortOn() As String
        Get
            Return PersonSearchCriteria.SortOn
        End Get
        Set(ByVal value As String)
            PersonSearchCriteria.SortOn = value
        End Set
    End Property

    Public Property SortDirection() As String
        Get
            Return PersonSearchCriteria.SortDirection
        End Get
        Set(ByVal value As String)
            PersonSearchCriteria.SortDirection = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed column names offered to the view; SortOn itself stores any string and is not checked
    ''' against this list.
    ''' </summary>
    Public ReadOnly Property SortOnOptions() As List(Of String)
        Get
            Return New List(Of String)({"Surname", "GivenName", "Type"})
        End Get
    End Property

    Public ReadOnly Property SortDirectionOptions() As List(Of String)
        Get
            ' ASC and DESC are the only directions offered; SortDirection, like SortOn, stores
            ' whatever is bound.
            Return New List(Of String)({"ASC", "DESC"})
        End Get
    End Property

#End Region

End Class
