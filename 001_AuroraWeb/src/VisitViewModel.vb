Imports System.ComponentModel.DataAnnotations
Imports System.Security
Imports System.Web
Imports Valvivio
''' <summary>
''' Edits one visit of a person. The setters load the visit, ApplyProperties copies form values onto
''' it and collects errors per field, and Save writes it.
''' </summary>
Public Class VisitViewModel
    Private _personSearch As PeopleSearchViewModel
    Private _visit As Visit
    Private _departureTime As TimeSpan?
    Private _arrivalTime As TimeSpan?
    Private _departureDate As Date?
    Private _arrivalDate As Date?
    Private _attendeeIDs As List(Of Guid)
    Private _attendees As List(Of Person)
    Private _status As Enums.VisitStatus
    Private _comment As String
    Private _personID As Guid
    Private _visitID As Guid
    Private _person As Person
    Private _performSave As Boolean
    Private _addingNew As Boolean
    Private _addingAttendee As Boolean
    Private _statusWasChanged As Boolean = False

#Region "Properties"
    Public Property PersonSearch() As PeopleSearchViewModel
        Get
            Return _personSearch
        End Get
        Set(ByVal value As PeopleSearchViewModel)
            _personSearch = value
        End Set
    End Property

    Public Property PerformSave() As Boolean
        Get
            Return _performSave
        End Get
        Set(ByVal value As Boolean)
            _performSave = value
        End Set
    End Property

    Public Property AddingNew() As Boolean
        Get
            Return _addingNew
        End Get
        Set(ByVal value As Boolean)
            _addingNew = value
        End Set
    End Property

    Public Property AddingAttendee() As Boolean
        Get
            Return _addingAttendee
        End Get
        Set(ByVal value As Boolean)
            _addingAttendee = value
        End Set
    End Property

    Public ReadOnly Property Person() As Person
        Get
            Return _person
        End Get
    End Property

    Public Property PersonID() As Guid
        Get
            Return _personID
        End Get
        Set(ByVal value As Guid)
            _personID = value
            _person = CType(HttpContext.Current.User, ValvivioPrincipal).People.GetPerson(_personID)
            If Not _person Is Nothing Then
                ' Unsaved edits on the person are discarded and the person is reloaded before any
                ' visit is taken from its list.
                _person.RejectChanges()
                _person.Refresh(False)
                'set the visit if there is a visit id and the person is set
                If Not Equals(_visitID, Guid.Empty) Then
                    ' Binding may set VisitID before or after PersonID. This branch covers VisitID
                    ' arriving first, and the VisitID setter covers the other order.
                    _visit = _person.Visits.FirstOrDefault(Function(v) Equals(v.ID, VisitID))
                    If Not _visit Is Nothing Then
                        ' Only stored visits have their changes rejected, so a new visit keeps its
                        ' unsaved values.
                        If Not _visit.IsNew Then _visit.RejectChanges()
                        SetVisit(_visit)
                    End If
                End If
            End If
        End Set
    End Property

    Public Property VisitID() As Guid
        Get
            Return _visitID
        End Get
        Set(ByVal value As Guid)
            _visitID = value
            If Not _person Is Nothing Then
                ' With a person set, the visit is looked up among that person's visits. Otherwise
                ' it is looked up among the principal's visits.
                _visit = _person.Visits.FirstOrDefault(Function(v) Equals(v.ID, VisitID))
                If Not _visit Is Nothing Then
                    If Not _visit.IsNew Then _visit.RejectChanges()
                    SetVisit(_visit)
                End If
            Else
                _visit = CType(HttpContext.Current.User, ValvivioPrincipal).Visits.FirstOrDefault(Function(v) Equals(v.ID, VisitID))
                If Not _visit Is Nothing Then
                    If Not _visit.IsNew Then _visit.RejectChanges()
                    SetVisit(_visit)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Visit() As Visit
        Get
            Return _visit
        End Get
    End Property
    <DataType(DataType.Time)>
    Public Property ArrivalTime() As TimeSpan?
        Get
            Return _arrivalTime
        End Get
        Set(ByVal value As TimeSpan?)
            _arrivalTime = value
        End Set
    End Property
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:MM/dd/yyyy}", ApplyFormatInEditMode:=True)>
    Public Property ArrivalDate() As Date?
        Get
            Dim d As Date? = Nothing
            If _arrivalDate IsNot Nothing Then
                ' Only the date part of _arrivalDate is used. Hours and minutes come from
                ' ArrivalTime and seconds are dropped. Example: the 5th at 14:00 with a time of
                ' 09:30:45 gives the 5th at 09:30:00.
                d = New Date(_arrivalDate.Value.Year, _arrivalDate.Value.Month, _arrivalDate.Value.Day)
                If _arrivalTime IsNot Nothing Then
                    d = d.Value.AddHours(_arrivalTime.Value.Hours)
                    d = d.Value.AddMinutes(_arrivalTime.Value.Minutes)
                End If
            End If
            Return d
        End Get
        Set(ByVal value As Date?)
            _arrivalDate = value
        End Set
    End Property
    <DataType(DataType.Time)>
    Public Property DepartureTime() As TimeSpan?
        Get
            Return _departureTime
        End Get
        Set(ByVal value As TimeSpan?)
            _departureTime = value
        End Set
    End Property
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:MM/dd/yyyy}", ApplyFormatInEditMode:=True)>
    Public Property DepartureDate() As Date?
        Get
            Dim d As Date? = Nothing
            If _departureDate IsNot Nothing Then
                ' Uses the same combination as ArrivalDate. The result is Nothing when no date is
                ' set, and midnight of that date when no time is set.
                d = New Date(_departureDate.Value.Year, _departureDate.Value.Month, _departureDate.Value.Day)
                If _departureTime IsNot Nothing Then
                    d = d.Value.AddHours(_departureTime.Value.Hours)
                    d = d.Value.AddMinutes(_departureTime.Value.Minutes)
                End If
            End If
            Return d
        End Get
        Set(ByVal value As Date?)
            _departureDate = value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return _comment
        End Get
        Set(ByVal value As String)
            _comment = value
        End Set
    End Property

    Public Property Status() As Enums.VisitStatus
        Get
            Return _status
        End Get
        Set(ByVal value As Enums.VisitStatus)
            _status = value
        End Set
    End Property

    Public Property StatusValue() As Integer
        Get
            ' Integer view of Status. Any integer is stored as is, including values with no named
            ' member.
            Return _status
        End Get
        Set(ByVal value As Integer)
            _status = value
        End Set
    End Property

    Public ReadOnly Property Attendees() As IEnumerable(Of Person)
        Get
            Return _attendees
        End Get
    End Property
#End Region

    Public Sub New()
        _personSearch = New PeopleSearchViewModel
        _attendeeIDs = New List(Of Guid)
        _attendees = New List(Of Person)
    End Sub

    Public Sub New(ByVal personID As Guid)
        _personSearch = New PeopleSearchViewModel
        _attendeeIDs = New List(Of Guid)
        _attendees = New List(Of Person)
        ' PersonID is set first so that later visit lookups go through the person.
        Me.PersonID = personID
    End Sub

    Public Sub New(ByVal visit As Visit, ByVal personID As Guid)
        _personSearch = New PeopleSearchViewModel
        _attendeeIDs = New List(Of Guid)
        _attendees = New List(Of Person)
        Me.PersonID = personID
        ' SetVisit runs after PersonID so the given visit replaces anything the PersonID setter
        ' loaded.
        SetVisit(visit)
    End Sub

    Public Sub New(ByVal visitID As Guid, ByVal personID As Guid)
        _personSearch = New PeopleSearchViewModel
        _attendeeIDs = New List(Of Guid)
        _attendees = New List(Of Person)
        Me.PersonID = personID
        ' With the person already set, VisitID finds the visit in that person's list.
        Me.VisitID = visitID
    End Sub

#Region "Methods"
    Public Sub Save()
        ' Does nothing unless PerformSave is set. _statusWasChanged is only set by
        ' ApplyProperties, so Save must follow it for a notice to go out.
        If _performSave Then
            'handle visit being attached to a new person
            If Not _person Is Nothing AndAlso Not _visit Is Nothing AndAlso _visit.IsNew Then
                'save from the person
                _person.Save()
                'send the email if status changed
                If _statusWasChanged Then
                    ' The notice is sent only after the save has returned.
                    _visit.SendNotificationEmail()
                End If
                'refresh the visit list
                _person.Visits.Refresh(False)
            Else
                If Not _visit Is Nothing Then
                    ' Stored visits, and visits with no person, are saved directly with the
                    ' current principal.
                    _visit.Save(CType(HttpContext.Current.User, ValvivioPrincipal))
                    'send email if the status changed
                    If _statusWasChanged Then
                        _visit.SendNotificationEmail()
                    End If
                ElseIf _visit Is Nothing Then
                    'in order to not handle new visits after setting arrival data,
                    'if a visit becomes member to the visit list,
                    'and it is not "new" this can only occur if the visit id is set and it is already in the list
                    Throw New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("VisitNoLongerExists"))
                ElseIf _person Is Nothing Then
                    Throw New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("VisitOwnerNoLongerExists"))
                End If
            End If
        End If
    End Sub

    Public Property AttendeeIDs() As List(Of Guid)
        Get
            Return _attendeeIDs
        End Get
        Set(ByVal value As List(Of Guid))
            ' Nothing clears the list instead of being stored, so the field is never Nothing. Any
            ' other list is kept by reference.
            If value Is Nothing Then
                _attendeeIDs.Clear()
            Else
                _attendeeIDs = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns errors keyed by property name, where the empty key is not tied to any one field. An
    ''' empty dictionary means every value was accepted.
    ''' </summary>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)
        Dim retVal As New Dictionary(Of String, ValidationException)
        'if this is NEW and the visit was nothing then attempt to create a new visit from the person
        If _addingNew And _visit Is Nothing And Not _person Is Nothing Then
            'try to create a new visit
            Try
                ' Reached only when AddingNew is set, no visit is loaded and a person exists.
                _visit = _person.ScheduleVisit()
            Catch ex As ValidationException
                'NOTE for new scheduling the arrival cannot be set to null
                retVal.Add("", ex)
            End Try
        End If

        'test the visit object for values
        If Not _visit Is Nothing Then
            'verify values of the visit being set
            Try
                'test arrival date value
                If _visit.Arrival <> ArrivalDate Then
                    ' When ArrivalDate is Nothing the comparison yields Nothing, which If treats
                    ' as False. The arrival is then left unchanged and .Value is never read.
                    _visit.Arrival = ArrivalDate.Value
                End If
            Catch ex As ValidationException
                retVal.Add("ArrivalDate", ex)
            End Try

            ' Each field has its own Try so that one rejected value does not stop the others from
            ' being applied and reported.
            Try
                'test departure date
                If Not Nullable.Equals(_visit.Departure, DepartureDate) Then
                    _visit.Departure = DepartureDate
                End If
            Catch ex As ValidationException
                retVal.Add("DepartureDate", ex)
            End Try
            'test status
            Try
                If _visit.Status <> Status Then
                    'mark that the visit status was changed
                    _visit.Status = Status
                    ' Set only once the visit has accepted the new status. A rejected status
                    ' throws first, so no notice is sent.
                    _statusWasChanged = True
                End If
            Catch ex As ValidationException
                retVal.Add("Status", ex)
            End Try

            Try
                'test comment
                If _visit.Comment <> Comment Then
                    _visit.Comment = Comment
                End If
            Catch ex As ValidationException
                retVal.Add("Comment", ex)
            End Try

            Try
                'clear and reset the attendees list
                _attendees.Clear()
                ' Holds the IDs already on the visit so the second loop does not add them twice.
                Dim attendeesNotRemoved As List(Of Guid) = New List(Of Guid)
                'remove the attendees already in the visit
                For Each person As Person In _visit.Attendees.ToList
                    'check if this person is in the ID list
                    If Not _attendeeIDs.Contains(person.ID) Then
                        'remove the person
                        _visit.Attendees.Remove(person)
                    Else
                        'add the ID to the added list
                        attendeesNotRemoved.Add(person.ID)
                        'add to the attendees list (shoudn't be nessesary but to be safe)
                        _attendees.Add(person)
                    End If
                Next
                'loop to add new attendess into the list
                For Each id As Guid In _attendeeIDs
                    ' Only IDs not already attending are looked up, and a Nothing result is
                    ' skipped without an error.
                    If Not attendeesNotRemoved.Contains(id) Then
                        'test access
                        ' A SecurityException for one attendee is recorded and the loop goes on
                        ' with the remaining IDs.
                        Try
                            'add the person from the database
                            Dim p As Person = CType(HttpContext.Current.User, ValvivioPrincipal).People.GetPerson(id)
                            If Not p Is Nothing Then
                                _visit.Attendees.Add(p)
                                _attendees.Add(p)
                            End If
                        Catch ex As SecurityException 'exception thrown if there is a security access issue
                            'by adding a validation error in this class the controller
                            'will use this error to reload the attendees
                            retVal("Attendees") = New ValidationException(ex.Message)
                        End Try
                    End If
                Next
            Catch ex As Exception
                ' Any other failure is logged in full, while the user sees only a general message
                ' under Attendees.
                ErrorManagement.LogError(ex.ToString)
                'by adding a validation error in this class the controller will use this error to reload the attendees
                retVal("Attendees") = New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("ProblemEditingAttendees"))
            End Try


            'test the visit validation and copy internals
            Dim errors As New List(Of ValvivioValidationError)
            ' Runs after all the setters so it checks the combined values.
            _visit.Validate(errors)
            For Each verr In errors
                For Each name As String In verr.PropertyNames
                    ' An error already raised by a setter wins, and a validation error for the
                    ' same property is dropped.
                    If Not retVal.ContainsKey(name) Then
                        retVal.Add(name, New ValidationException(verr.ErrorMessage))
                    End If
                Next
            Next
        Else
            'not a visit to update
            retVal.Add("", New ValidationException(HtmlHelpers.AuroraWebExtensions.RetrieveResource("VisitNoLongerExists")))
        End If
        Return retVal
    End Function

    Private Sub SetVisit(ByVal visit As Visit)
        _visit = visit
        _visitID = visit.ID
        _comment = _visit.Comment
        _status = _visit.Status
        _arrivalDate = _visit.Arrival
        ' This TimeSpan holds the time of day only, and the date getters read only Hours and
        ' Minutes from it. Example: an arrival at 09:30:45 comes back from ArrivalDate as 09:30.
        Me._arrivalTime = New TimeSpan(_visit.Arrival.Hour, _visit.Arrival.Minute, _visit.Arrival.Second)
        If _visit.Departure IsNot Nothing Then
            _departureDate = _visit.Departure
            Me._departureTime = New TimeSpan(_visit.Departure.Value.Hour, _visit.Departure.Value.Minute, _visit.Departure.Value.Second)
        Else
            _departureDate = Nothing
            _departureTime = Nothing
        End If
        ' The IDs are rebuilt from the visit so that ApplyProperties compares against its current
        ' attendees.
        _attendeeIDs.Clear()
        For Each person As Person In _visit.Attendees.ToList
            _attendeeIDs.Add(person.ID)
            _attendees.Add(person)
        Next
    End Sub
#End Region
End Class
