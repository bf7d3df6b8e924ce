' Wraps one per-site credential setting for an edit form. Assigning the setting copies its values
' into local fields, the form reads and posts those fields, and ApplyProperties later writes them
' back to the setting. ChangedIDs records which fields the posted form reported as edited. For
' most fields, ApplyProperties writes a differing value only when its name is in that record;
' otherwise it resets the local value from the setting. Dates and times are edited as separate
' date and time-of-day fields and joined again by the ValidFrom and ValidTo getters, and
' validation errors are returned keyed by property name.
Imports System.ComponentModel.DataAnnotations
Imports AuroraWeb.HtmlHelpers

Public Class CredentialSettingsBySiteWebViewModel


#Region "Constructor"

    ''' <summary>
    ''' Leaves every field at its default, so _assignedGroupIDs stays Nothing until
    ''' CredentialSettingsBySite is assigned; AssignedGroups reads its Count and so needs that
    ''' assignment first.
    ''' </summary>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Goes through the CredentialSettingsBySite setter, so all local fields are filled from the
    ''' setting at construction.
    ''' </summary>
    Public Sub New(ByVal credentialSiteSetting As Valvivio.CredentialSettingsBySite)
        Me.CredentialSettingsBySite = credentialSiteSetting
    End Sub
#End Region

#Region "Members"
    Private _isTemporary As Boolean

    Private _limitedUses As Integer?

    ' used for soft delete
    Private _markedForDeletion As Boolean

    Private _credential As Valvivio.Credential

    Private _credentialID As Guid

    Private _site As Valvivio.Site

    Private _siteID As Guid

    ''' <summary>
    ''' Caches the joined date and time; once it holds a value, the getter stops rebuilding it from
    ''' _validFromDate and _validFromTime.
    ''' </summary>
    Private _validFrom As Date?

    Private _validTo As Date?

    ''' <summary>
    ''' Date and time-of-day halves that the form edits; the ValidFrom and ValidTo getters join them
    ''' into _validFrom and _validTo.
    ''' </summary>
    Private _validFromDate As Date?

    Private _validToDate As Date?

    Private _validFromTime As TimeSpan?

    Private _validToTime As TimeSpan?

    Private _assignedGroups As Valvivio.GroupList

    ''' <summary>
    ''' Holds IDs only, filled from the setting's groups; AssignedGroups looks them up again among
    ''' the current Site's groups.
    ''' </summary>
    Private _assignedGroupIDs As List(Of Guid)

    Private _temporaryGroup As Valvivio.Group

    Private _temporaryGroupID As Guid

    ''' <summary>
    ''' The wrapped domain object that ApplyProperties writes into and validates.
    ''' </summary>
    Private _credentialSetting As Valvivio.CredentialSettingsBySite

    ''' <summary>
    ''' Bare property names, the text after the first dot of each ChangedIDs entry, that
    ''' ApplyProperties treats as edited; a name is never added twice.
    ''' </summary>
    Private _credentialSettingsBySiteChangedIDs As List(Of String) = New List(Of String)

    Private _changedIDs() As String

    ''' <summary>
    ''' Nullable backing values left public; the Boolean EnablePresent2DoorToggle and
    ''' EnableDeadboltOverride properties read .Value from them.
    ''' </summary>
    Public Property _enablePresent2DoorToggle As Boolean?

    Public Property _enableDeadboltOverride As Boolean?

    Public Property UIIndex As Integer

    ''' <summary>
    ''' When True, ApplyProperties rebuilds the setting's group assignments from _assignedGroupIDs;
    ''' otherwise it does so only for a new setting.
    ''' </summary>
    Public Property GroupsChanged As Boolean

#End Region

#Region "Properties"
    Friend Property ChangedIDs() As String()
        Get
            Return _changedIDs
        End Get
        Set(ByVal value() As String)
            _changedIDs = value
            If _changedIDs IsNot Nothing Then
                For Each id As String In _changedIDs
                    ' Takes the text after the first dot, so "Settings[0].LimitedUses" gives
                    ' "LimitedUses"; an ID without a dot has IndexOf -1, and Substring(0) keeps it
                    ' whole.
                    Dim index = id.Substring(id.IndexOf("."c) + 1)
                    Select Case index
                        ' Only these names are recorded. Other IDs stay in _changedIDs but have no
                        ' effect on ApplyProperties, and names gathered by earlier assignments are
                        ' never removed.
                        Case "ValidFromDate", "ValidToDate", "TemporaryGroup", "IsTemporary", "LimitedUses", "ValidFrom", "ValidTo", "ValidFromTime", "ValidToTime", "EnableDeadboltOverride", "EnablePresent2DoorToggle"
                            If Not Me._credentialSettingsBySiteChangedIDs.Contains(index) Then Me._credentialSettingsBySiteChangedIDs.Add(index)
                    End Select
                Next
            Else
                ' A Nothing assignment becomes an empty array, so the getter does not return
                ' Nothing after a set; the recorded names are left as they were.
                Me._changedIDs = New String() {}
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing, not an empty list, when Site is unset.
    ''' </summary>
    Public ReadOnly Property GroupOptions As IEnumerable(Of Valvivio.Group)
        Get
            Dim returnValue As List(Of Valvivio.Group) = Nothing
            If Site IsNot Nothing Then
                ' Keeps active groups plus any assigned inactive ones, so a current assignment
                ' still appears; assigned groups sort first, then by name. AssignedGroups builds a
                ' new list on each of these calls.
                Dim groupList = (From g In Site.Groups Where g.Active OrElse AssignedGroups.Contains(g) Select g Order By AssignedGroups.Contains(g) Descending, g.Name)
                returnValue = New List(Of Valvivio.Group)(groupList)
            End If
            Return returnValue
        End Get
    End Property

    Public Property IsTemporary() As Boolean
        Get
            Return Me._isTemporary
        End Get
        Set(ByVal value As Boolean)
            Me._isTemporary = value

        End Set
    End Property

    ''' <summary>
    ''' Model validation checks 0 to 250; Nothing passes, because the Range attribute accepts null
    ''' values.
    ''' </summary>
    <Range(0, 250, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RangeLimitedUses")>
    Public Property [LimitedUses]() As Integer?
        Get
            Return Me._limitedUses
        End Get
        Set(ByVal value As Integer?)
            Me._limitedUses = value
        End Set
    End Property

    ''' <summary>
    ''' Yields 0 rather than Nothing when no setting is wrapped.
    ''' </summary>
    Public ReadOnly Property OriginalLimitedUses() As UInteger?
        Get
            Return If(Me._credentialSetting Is Nothing, 0, Me._credentialSetting.OriginalLimitedUses)
        End Get
    End Property

    ''' <summary>
    ''' Inverse view of _markedForDeletion; setting this or MarkedForDeletion changes the same flag,
    ''' so a form can post either one.
    ''' </summary>
    Public Property IsAssignedToSite() As Boolean
        Get
            Return Not Me._markedForDeletion
        End Get
        Set(ByVal value As Boolean)
            Me._markedForDeletion = Not value
        End Set
    End Property

    Public Property MarkedForDeletion() As Boolean
        Get
            Return Me._markedForDeletion
        End Get
        Set(ByVal value As Boolean)
            Me._markedForDeletion = value
        End Set
    End Property

    Public Property [Credential]() As Valvivio.Credential
        Get
            Return Me._credential
        End Get
        Set(ByVal value As Valvivio.Credential)
            ' Keeps _credentialID in step with the object, with Guid.Empty for Nothing.
            Me._credential = value
            If Me._credential IsNot Nothing Then
                Me._credentialID = Me._credential.ID
            Else
                Me._credentialID = Guid.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting the ID alone leaves Credential unchanged, so the two can disagree until Credential
    ''' is set again.
    ''' </summary>
    Public Property CredentialID() As Guid
        Get
            Return Me._credentialID
        End Get
        Set(ByVal value As Guid)
            Me._credentialID = value
        End Set
    End Property

    Public Property Site() As Valvivio.Site
        Get
            Return Me._site
        End Get
        Set(ByVal value As Valvivio.Site)
            Me._site = value
            If value IsNot Nothing Then
                Me._siteID = Me._site.ID
            Else
                Me._siteID = Guid.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting the ID alone leaves Site unchanged; AssignedGroups, GroupOptions and the encoding
    ''' properties use the Site object, not this ID.
    ''' </summary>
    Public Property SiteID() As Guid
        Get
            Return Me._siteID
        End Get
        Set(ByVal value As Guid)
            Me._siteID = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the date and time on first read. For example, ValidFromDate 03/15 at midnight and
    ''' ValidFromTime 14:30 give 03/15 14:30. Only hours and minutes are added, so seconds in the
    ''' time are dropped, and any time already in ValidFromDate is kept and added to.
    ''' </summary>
    Public Property ValidFrom() As Date?
        Get
            ' Rebuilt only while _validFrom is Nothing, so once a value exists, later edits to
            ' ValidFromDate or ValidFromTime show only after ValidFrom is set to Nothing.
            If Me._validFrom Is Nothing AndAlso Me.ValidFromDate IsNot Nothing Then
                Me._validFrom = Me._validFromDate
                If Me.ValidFromTime IsNot Nothing Then
                    Me._validFrom = Me._validFrom.Value.AddHours(Me._validFromTime.Value.Hours)
                    Me._validFrom = Me._validFrom.Value.AddMinutes(Me._validFromTime.Value.Minutes)
                End If
            End If
            Return Me._validFrom
        End Get
        Set(ByVal value As Date?)
            Me._validFrom = value
        End Set
    End Property

    ''' <summary>
    ''' Same joining as ValidFrom, for the end of the range, with the same caching once _validTo has
    ''' a value.
    ''' </summary>
    Public Property ValidTo() As Date?
        Get
            If Me._validTo Is Nothing AndAlso Me.ValidToDate IsNot Nothing Then
                Me._validTo = Me._validToDate
                If Me.ValidToTime IsNot Nothing Then
                    Me._validTo = Me._validTo.Value.AddHours(Me._validToTime.Value.Hours)
                    Me._validTo = Me._validTo.Value.AddMinutes(Me._validToTime.Value.Minutes)
                End If
            End If
            Return Me._validTo
        End Get
        Set(ByVal value As Date?)
            Me._validTo = value
        End Set
    End Property

    ''' <summary>
    ''' ApplyFormatInEditMode makes edit inputs use the month/day/year form as well as display.
    ''' </summary>
    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:MM/dd/yyyy}", ApplyFormatInEditMode:=True)>
    Public Property ValidFromDate() As Date?
        Get
            Return Me._validFromDate
        End Get
        Set(ByVal value As Date?)
            Me._validFromDate = value
        End Set
    End Property

    <DataType(DataType.Date)>
    <DisplayFormat(DataFormatString:="{0:MM/dd/yyyy}", ApplyFormatInEditMode:=True)>
    Public Property ValidToDate() As Date?
        Get
            Return Me._validToDate
        End Get
        Set(ByVal value As Date?)
            Me._validToDate = value
        End Set
    End Property

    ''' <summary>
    ''' The colon is escaped because TimeSpan custom formats need literal characters escaped; the
    ''' result shows hours and minutes, such as 09:05.
    ''' </summary>
    <DataType(DataType.Time)>
    <DisplayFormat(DataFormatString:="{0:hh\:mm}", ApplyFormatInEditMode:=True)>
    Public Property ValidFromTime() As TimeSpan?
        Get
            Return Me._validFromTime
        End Get
        Set(ByVal value As TimeSpan?)
            Me._validFromTime = value
        End Set
    End Property

    <DataType(DataType.Time)>
    <DisplayFormat(DataFormatString:="{0:hh\:mm}", ApplyFormatInEditMode:=True)>
    Public Property ValidToTime() As TimeSpan?
        Get
            Return Me._validToTime
        End Get
        Set(ByVal value As TimeSpan?)
            Me._validToTime = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty list unless there are stored IDs, a setting is wrapped and Site is set.
    ''' Each stored ID is looked up among the current Site's groups, IDs with no match are skipped,
    ''' and output follows the order of _assignedGroupIDs.
    ''' </summary>
    Public ReadOnly Property AssignedGroups() As List(Of Valvivio.Group)
        Get
            ' This needs to de-reference the groups from other sites
            Dim returnValue As New List(Of Valvivio.Group)
            If Me._assignedGroupIDs.Count > 0 AndAlso Me._credentialSetting IsNot Nothing AndAlso Me.Site IsNot Nothing Then
                ' Copies Site.Groups into a list once, so the per-ID lookups do not enumerate the
                ' site's collection again.
                Dim groups As List(Of Valvivio.Group) = New List(Of Valvivio.Group)(From g In Me.Site.Groups Select g)
                For Each groupID As Guid In Me._assignedGroupIDs
                    Dim assignedGroup As Valvivio.Group = (From g2 In groups Where g2.Equals(groupID)).FirstOrDefault

                    If assignedGroup IsNot Nothing Then
                        returnValue.Add(assignedGroup)
                    End If
                Next
            End If
            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, so callers can add or remove IDs that ApplyProperties later writes;
    ''' it is Nothing until a setting is assigned.
    ''' </summary>
    Public ReadOnly Property AssignedGroupIDs() As List(Of Guid)
        Get
            Return Me._assignedGroupIDs
        End Get
    End Property

    Public Property TemporaryGroup() As Valvivio.Group
        Get
            Return Me._temporaryGroup
        End Get
        Set(ByVal value As Valvivio.Group)
            ' Keeps _temporaryGroupID in step with the object, with Guid.Empty for Nothing.
            Me._temporaryGroup = value
            If value IsNot Nothing Then
                Me._temporaryGroupID = Me._temporaryGroup.ID
            Else
                Me._temporaryGroupID = Guid.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting the ID alone leaves TemporaryGroup as it was; ApplyProperties compares and applies
    ''' by this ID, not by the object.
    ''' </summary>
    Public Property TemporaryGroupID() As Guid
        Get
            Return Me._temporaryGroupID
        End Get
        Set(ByVal value As Guid)
            Me._temporaryGroupID = value
        End Set
    End Property

    ''' <summary>
    ''' Needs a value set first, normally by the CredentialSettingsBySite setter; .Value on an empty
    ''' nullable throws InvalidOperationException.
    ''' </summary>
    Public Property EnableDeadboltOverride() As Boolean
        Get
            Return Me._enableDeadboltOverride.Value
        End Get
        Set(value As Boolean)
            Me._enableDeadboltOverride = value
        End Set
    End Property

    Public Property EnablePresent2DoorToggle() As Boolean
        Get
            Return Me._enablePresent2DoorToggle.Value
        End Get
        Set(value As Boolean)
            Me._enablePresent2DoorToggle = value
        End Set
    End Property

    ''' <summary>
    ''' Lists the rooms a card number reaches at this site, and needs a wrapped setting plus a
    ''' credential with a card format and a card number.
    ''' </summary>
    Public ReadOnly Property AssignedToRooms() As List(Of String)
        Get
            Dim returnValue As New List(Of String)
            If Me.CredentialSettingsBySite IsNot Nothing AndAlso Me._credential IsNot Nothing AndAlso Me._credential.CardFormat IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me._credential.CardNumber) AndAlso Me._credential.CardNumber IsNot Nothing Then
                ' With a dash, only the second part is used, so "12-345" gives "345". Without one,
                ' dots become spaces and are trimmed, so "345." gives "345"; text with an inner
                ' space fails the parse below and gives no rooms.
                Dim CardNumParts() As String = Me._credential.CardNumber.Split("-"c)
                Dim cardNum As String
                If CardNumParts.Count > 1 Then
                    cardNum = CardNumParts(1)
                Else
                    cardNum = CardNumParts(0).Replace(".", " ").Trim
                End If

                Dim parsedCardNumber As Integer
                If Integer.TryParse(cardNum, parsedCardNumber) Then
                    ' Queries the best-door rows for the parsed number, card format and site; each
                    ' row becomes text such as "[GroupName] DoorName" from the BestDoorGroupName
                    ' and BestDoorName columns.
                    Dim dt As DataTable = Valvivio.CredentialSettingsBySite.GetAssignedBestRooms(parsedCardNumber, Me._credential.CardFormat, Me.Site)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As Object In dt.Rows
                            returnValue.Add($"[{dr("BestDoorGroupName")}] {dr("BestDoorName")}")
                        Next
                    End If
                End If
            End If
            ' The result is never empty: with no match, or when any check above fails, its only
            ' entry is the localized "None" resource.
            If returnValue.Count = 0 Then
                returnValue.Add(Valvivio.Utils.GetResource("None"))
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Only Wiegand cards with a card number get a date, formatted with the DateToStringFormat
    ''' resource; the result is empty when no date is recorded. Site is read here without a null
    ''' check, so it must be set.
    ''' </summary>
    Public ReadOnly Property LastEncoded() As String
        Get
            Dim returnValue As String = String.Empty
            If Me._credential IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me._credential.CardNumber) AndAlso Me._credential.CardFormat IsNot Nothing AndAlso Me._credential.CardFormat.FormatType = Valvivio.Enums.CardFormatTypes.Wiegand Then
                Dim lastEncodedDate As Date? = Valvivio.CredentialSettingsBySite.GetLastEncodedDate(Me._credential.CardNumber, Me.Site.ID)
                returnValue = If(lastEncodedDate.HasValue, lastEncodedDate.Value.ToString(Valvivio.Utils.GetResource("DateToStringFormat")), String.Empty)
            End If
            Return returnValue
        End Get
    End Property
    ''' <summary>
    ''' Empty for non-Wiegand formats, for formats with no issue code length, and for a code of 0 or
    ''' less; issueCodeValue stays 0 when no lookup is made.
    ''' </summary>
    Public ReadOnly Property IssueCode() As String
        Get
            Dim returnValue As String = String.Empty
            Dim issueCodeValue As Integer
            If Me._credential IsNot Nothing AndAlso Me._credential.CardFormat IsNot Nothing AndAlso Me._credential.CardFormat.FormatType = Valvivio.Enums.CardFormatTypes.Wiegand Then
                If Me._credential.CardFormat.IssueCodeLength > 0 Then
                    issueCodeValue = Valvivio.CredentialSettingsBySite.GetIssueCode(Me._credential.CardNumber, Me.Site.ID)
                End If

                If issueCodeValue > 0 Then
                    returnValue = issueCodeValue.ToString
                Else
                    returnValue = String.Empty
                End If
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Joins the last-encoded and issue-code texts for Wiegand cards. Unlike LastEncoded, the date
    ''' goes in with its default string form, and a missing date leaves only the label and colon.
    ''' Unlike IssueCode, a code of 0 is still shown when the format has an issue code length.
    ''' </summary>
    Public ReadOnly Property EncodingDetails() As String
        Get
            Dim returnValue As String = String.Empty
            If Me._credential IsNot Nothing AndAlso Me._credential.CardFormat IsNot Nothing AndAlso Me._credential.CardFormat.FormatType = Valvivio.Enums.CardFormatTypes.Wiegand Then
                Dim lastEncodedText As String = $"{Valvivio.Utils.GetResource("LastEncoded")}:{Valvivio.CredentialSettingsBySite.GetLastEncodedDate(Me._credential.CardNumber, Me.Site.ID)} "
                Dim issueCodeText As String = String.Empty
                If Me._credential.CardFormat.IssueCodeLength > 0 Then
                    issueCodeText = $"{Valvivio.Utils.GetResource("IssueCode")}: {Valvivio.CredentialSettingsBySite.GetIssueCode(Me._credential.CardNumber, Me.Site.ID)}"
                End If
                If String.IsNullOrEmpty(issueCodeText) Then
                    returnValue = lastEncodedText
                Else
                    returnValue = $"{lastEncodedText} {issueCodeText}"
                End If
            End If

            Return returnValue
        End Get
    End Property

    Public Property [CredentialSettingsBySite]() As Valvivio.CredentialSettingsBySite
        Get
            Return Me._credentialSetting
        End Get
        Set(ByVal value As Valvivio.CredentialSettingsBySite)
            Me._credentialSetting = value
            ' When the value is Nothing or has no Site, only the reference is stored and the local
            ' fields keep their earlier values.
            If value IsNot Nothing AndAlso value.Site IsNot Nothing Then

                Me.Credential = value.Credential
                Me.Site = value.Site
                Me.IsTemporary = value.IsTemporary
                Me.LimitedUses = value.LimitedUses
                Me.MarkedForDeletion = MarkedForDeletion
                ' ValidFrom and ValidTo are set directly, so their getters return these values
                ' rather than joining the date and time fields again.
                Me.ValidFrom = value.ValidFrom
                Me.ValidTo = value.ValidTo
                Me.EnablePresent2DoorToggle = value.EnablePresent2DoorToggle
                Me.EnableDeadboltOverride = value.EnableDeadboltOverride

                ' The full date-times go into the date fields too, and the time-of-day is split
                ' out next; a missing date gives a 00:00 time rather than Nothing.
                Me.ValidFromDate = value.ValidFrom
                Me.ValidToDate = value.ValidTo
                Me.ValidFromTime = If(value.ValidFrom Is Nothing, New TimeSpan, value.ValidFrom.Value.TimeOfDay)
                Me.ValidToTime = If(value.ValidTo Is Nothing, New TimeSpan, value.ValidTo.Value.TimeOfDay)

                Me.TemporaryGroup = value.TemporaryGroup

                ' A new ID list replaces any earlier one, so assigning a different setting drops
                ' the IDs of the previous one.
                Me._assignedGroupIDs = New List(Of Guid)

                For Each assGroups As Valvivio.Group In value.AssignedGroups
                    Me._assignedGroupIDs.Add(assGroups.ID)
                Next


                ' A new setting has no stored values to keep, so every editable field is marked as
                ' changed. The leading dot matches the form that ChangedIDs strips, so
                ' ".IsTemporary" is recorded as "IsTemporary" and ApplyProperties writes all of
                ' them.
                If Me._credentialSetting.IsNew Then
                    Dim chgFields As New List(Of String)
                    With Me
                        chgFields.AddRange(New String() {
                                       ".IsTemporary",
                                       ".LimitedUses",
                                       ".TemporaryGroup",
                                       ".ValidFromDate",
                                       ".ValidToDate",
                                       ".ValidFrom",
                                       ".ValidTo",
                                       ".ValidFromTime",
                                       ".ValidToTime",
                                       ".EnableDeadboltOverride",
                                       ".EnablePresent2DoorToggle"})
                    End With
                    Me.ChangedIDs = chgFields.ToArray
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes edited values into the wrapped setting and returns errors keyed by property name. It
    ''' needs a current HTTP request. Users with Edit-Credentials always pass the role check, and
    ''' those with only Add-Credentials pass only for a credential not yet saved.
    ''' </summary>
    Public Function ApplyProperties() As Dictionary(Of String, ValidationException)

        Dim returnValue As New Dictionary(Of String, ValidationException)
        If System.Web.HttpContext.Current.User.IsInRole("Edit-Credentials") OrElse
                (System.Web.HttpContext.Current.User.IsInRole("Add-Credentials") AndAlso Me.Credential.IsNew) Then
            If Me._credentialSetting IsNot Nothing Then
                ' On a soft delete, the credential is removed from the setting's site. The person
                ' is removed from that site only when their enrollment there is itself new, so an
                ' existing enrollment stays.
                If Me.MarkedForDeletion OrElse Not Me.IsAssignedToSite Then
                    Dim removedSite As Valvivio.Site = Me._credentialSetting.Site
                    ' Removal happens only if the credential still lists a setting for that site.
                    Dim sel =
                        (From s In Me._credentialSetting.Credential.SettingsBySite Where s.Site IsNot Nothing AndAlso s.Site = removedSite).FirstOrDefault
                    If sel IsNot Nothing Then
                        Dim person = (From psbs In Me._credentialSetting.Credential.Person.EnrolledSites Where psbs.Site IsNot Nothing AndAlso psbs.Site = removedSite).FirstOrDefault
                        If person IsNot Nothing AndAlso person.IsNew Then
                            Me._credentialSetting.Credential.Person.RemoveFromSite(removedSite)
                        End If
                        Me._credentialSetting.Credential.RemoveFromSite(removedSite)
                    End If
                Else

                    Try
                        ' Pattern for each field: when the form and the setting differ, a name in
                        ' the change list writes the form value to the setting; otherwise the
                        ' local field is reset from the setting, dropping values that were posted
                        ' but not edited.
                        If Me._credentialSetting.IsTemporary <> Me.IsTemporary Then
                            If Me._credentialSettingsBySiteChangedIDs.Contains("IsTemporary") Then
                                Me._credentialSetting.IsTemporary = Me._isTemporary
                            Else
                                Me._isTemporary = Me._credentialSetting.IsTemporary
                            End If
                        End If

                    Catch ex As ValidationException
                        returnValue.Add("IsTemporary", ex)
                    End Try
                    Try
                        ' The three-part test covers Nothing on either side, because <> between
                        ' nullables yields Nothing, which If treats as False, when one side is
                        ' empty. For example, setting 5 with form Nothing counts as a change.
                        If ((Me._credentialSetting.LimitedUses IsNot Nothing AndAlso Me.LimitedUses Is Nothing) OrElse (Me._credentialSetting.LimitedUses Is Nothing AndAlso Me.LimitedUses IsNot Nothing) OrElse (Me._credentialSetting.LimitedUses IsNot Nothing AndAlso Me.LimitedUses IsNot Nothing AndAlso Me._credentialSetting.LimitedUses <> Me.LimitedUses)) Then
                            If Me._credentialSettingsBySiteChangedIDs.Contains("LimitedUses") Then
                                Me._credentialSetting.LimitedUses = Me._limitedUses
                            Else
                                Me._limitedUses = Me._credentialSetting.LimitedUses
                            End If
                        End If
                    Catch ex As ValidationException
                        ' Unlike IsTemporary, the message is prefixed with the setting's ToString
                        ' text.
                        returnValue.Add("LimitedUses", New ValidationException($"{Me._credentialSetting.ToString} {ex.Message}"))
                    End Try
                    ' Dates and times are checked together if any of the four parts was marked as
                    ' changed; otherwise the local values are reset from the setting further down.
                    If Me._credentialSettingsBySiteChangedIDs.Contains("ValidFromDate") Or Me._credentialSettingsBySiteChangedIDs.Contains("ValidToDate") Or Me._credentialSettingsBySiteChangedIDs.Contains("ValidFromTime") Or Me._credentialSettingsBySiteChangedIDs.Contains("ValidToTime") Then
                        ' We need to do an override of dates and times here
                        If Me.ValidFrom Is Nothing AndAlso Me.ValidFromTime IsNot Nothing AndAlso Me.ValidFromTime <> New TimeSpan Then
                            ' A time other than 00:00 with no date is an error; 00:00 without a
                            ' date is accepted, because the setting assignment fills a missing
                            ' time with an empty TimeSpan.
                            returnValue.Add("ValidFromDate", New ValidationException($"{Me._credentialSetting.ToString} {RetrieveResource("DataTypeDate")}"))
                        End If
                        If Me.ValidTo Is Nothing AndAlso Me.ValidToTime IsNot Nothing AndAlso Me.ValidToTime <> New TimeSpan Then
                            returnValue.Add("ValidToDate", New ValidationException($"{Me._credentialSetting.ToString} {RetrieveResource("DataTypeDate")}"))
                        End If
                        If Me.ValidFrom IsNot Nothing AndAlso Me.ValidFromTime Is Nothing Then
                            ' A date with no time is an error. These checks only add entries, and
                            ' the range is still applied below.
                            returnValue.Add("ValidFromTime", New ValidationException($"{Me._credentialSetting.ToString} {RetrieveResource("RequiredValidFromTime")}"))
                        End If
                        If Me.ValidTo IsNot Nothing AndAlso Me.ValidToTime Is Nothing Then
                            returnValue.Add("ValidToTime", New ValidationException($"{Me._credentialSetting.ToString} {RetrieveResource("RequiredValidToTime")}"))
                        End If

                        ' Detects a change at either end, treating Nothing as in the LimitedUses
                        ' test, and passes both ends in one call.
                        If (Me._credentialSetting.ValidFrom IsNot Nothing AndAlso Me.ValidFrom Is Nothing) OrElse (Me._credentialSetting.ValidFrom Is Nothing AndAlso Me.ValidFrom IsNot Nothing) OrElse (Me._credentialSetting.ValidFrom <> Me.ValidFrom) OrElse (((Me._credentialSetting.ValidTo IsNot Nothing AndAlso Me.ValidTo Is Nothing) OrElse (Me._credentialSetting.ValidTo Is Nothing AndAlso Me.ValidTo IsNot Nothing)) OrElse (Me._credentialSetting.ValidTo <> Me.ValidTo)) Then
                            Try
                                Me._credentialSetting.SetTemporaryDateRange(Me.ValidFrom, Me.ValidTo)
                            Catch ex As ValidationException
                                ' One exception is shared by all six date and time keys so each
                                ' related input shows the range error; keys already filled by the
                                ' checks above keep their own message.
                                Dim soloException = New ValidationException($"{Me._credentialSetting.ToString} {ex.Message}")
                                If Not returnValue.ContainsKey("ValidFrom") Then returnValue.Add("ValidFrom", soloException)
                                If Not returnValue.ContainsKey("ValidTo") Then returnValue.Add("ValidTo", soloException)
                                If Not returnValue.ContainsKey("ValidFromDate") Then returnValue.Add("ValidFromDate", soloException)
                                If Not returnValue.ContainsKey("ValidToDate") Then returnValue.Add("ValidToDate", soloException)
                                If Not returnValue.ContainsKey("ValidFromTime") Then returnValue.Add("ValidFromTime", soloException)
                                If Not returnValue.ContainsKey("ValidToTime") Then returnValue.Add("ValidToTime", soloException)
                            End Try
                        End If
                    Else
                        ' Drops any posted dates when none of the date or time fields was marked
                        ' as changed.
                        Me.ValidFrom = Me._credentialSetting.ValidFrom
                        Me.ValidTo = Me._credentialSetting.ValidTo
                    End If

                    ' The deadbolt and door-toggle options are applied only for biometric
                    ' credentials; other types leave the setting's values as they are. Both
                    ' getters need a value, which the setting assignment supplies.
                    If Me._credential.Type = Valvivio.Enums.CredentialType.Biometric Then

                        Try
                            If Me._credentialSetting.EnableDeadboltOverride <> Me.EnableDeadboltOverride Then
                                If Me._credentialSettingsBySiteChangedIDs.Contains("EnableDeadboltOverride") Then
                                    Me._credentialSetting.EnableDeadboltOverride = Me.EnableDeadboltOverride
                                Else
                                    Me._enableDeadboltOverride = Me._credentialSetting.EnableDeadboltOverride
                                End If
                            End If
                        Catch ex As ValidationException
                            returnValue.Add("EnableDeadboltOverride", ex)
                        End Try

                        Try
                            If Me._credentialSetting.EnablePresent2DoorToggle <> Me.EnablePresent2DoorToggle Then
                                If Me._credentialSettingsBySiteChangedIDs.Contains("EnablePresent2DoorToggle") Then
                                    Me._credentialSetting.EnablePresent2DoorToggle = Me.EnablePresent2DoorToggle
                                Else
                                    Me._enablePresent2DoorToggle = Me._credentialSetting.EnablePresent2DoorToggle
                                End If
                            End If
                        Catch ex As ValidationException
                            returnValue.Add("EnablePresent2DoorToggle", ex)
                        End Try

                    End If

                    ' Groups are replaced as a whole: every current assignment is removed, then
                    ' each stored ID found among the site's groups is added again. ToList copies
                    ' the collection first, so removing items during the loop is allowed.
                    If Me.GroupsChanged OrElse Me._credentialSetting.IsNew Then
                        For Each grp In Me._credentialSetting.AssignedGroups.ToList
                            Me._credentialSetting.AssignedGroups.Remove(grp)
                        Next
                        If Me._assignedGroupIDs.Count > 0 Then
                            For Each groupID As Guid In Me._assignedGroupIDs
                                Dim grp As Valvivio.Group = (From g In _credentialSetting.Site.Groups Where g.ID.Equals(groupID)).FirstOrDefault

                                If grp IsNot Nothing Then
                                    Try
                                        Me._credentialSetting.AssignedGroups.Add(grp)
                                    Catch argEx As ArgumentException
                                        ' Only the first failing group is recorded, and the loop
                                        ' stops there, so later groups stay unassigned.
                                        If Not returnValue.ContainsKey("AssignedGroups") Then
                                            returnValue.Add("AssignedGroups", New ValidationException($"{Me._credentialSetting.ToString} {argEx.Message}"))
                                            Exit For
                                        End If
                                    Catch ex As ValidationException
                                        If Not returnValue.ContainsKey("AssignedGroups") Then
                                            returnValue.Add("AssignedGroups", New ValidationException($"{Me._credentialSetting.ToString} {ex.Message}"))
                                            Exit For
                                        End If
                                    End Try
                                End If

                            Next
                        End If
                    End If

                    ' Temporary group changes apply only under the TemporaryGroup license; a
                    ' TemporaryGroupID that matches no site group sets the setting's group to
                    ' Nothing.
                    If Valvivio.SoftwareRegistration.IsLicensedFor(Valvivio.Enums.LicenseType.TemporaryGroup) Then
                        Try
                            If (Me._credentialSetting.TemporaryGroup IsNot Nothing AndAlso Me.TemporaryGroupID = Guid.Empty) OrElse (Me._credentialSetting.TemporaryGroup Is Nothing AndAlso Me.TemporaryGroupID <> Guid.Empty) OrElse (Me._credentialSetting.TemporaryGroup Is Nothing OrElse Not Me._credentialSetting.TemporaryGroup.ID.Equals(Me.TemporaryGroupID)) Then
                                If Me._credentialSettingsBySiteChangedIDs.Contains("TemporaryGroup") Then
                                    Me._credentialSetting.TemporaryGroup = Me._credentialSetting.Site.Groups.Where(Function(x) x.ID.Equals(Me.TemporaryGroupID)).FirstOrDefault
                                Else
                                    ' Without a change entry, the local ID is reset to the
                                    ' setting's group, or to Guid.Empty when it has none.
                                    Me.TemporaryGroupID = If(Me._credentialSetting.TemporaryGroup Is Nothing, Guid.Empty, Me._credentialSetting.TemporaryGroup.ID)
                                End If

                            End If
                        Catch ex As ValidationException
                            Dim soloException = New ValidationException($"{Me._credentialSetting.ToString} {ex.Message}")
                            returnValue.Add("TemporaryGroup", soloException)
                        End Try
                    End If

                    ' Verify data

                    Dim ValidationErrors As New List(Of Valvivio.ValvivioValidationError)
                    ' The last check runs on the setting itself. Each error is recorded under
                    ' every property it names, an earlier error for the same key is kept, and the
                    ' message is prefixed with the setting's text.
                    If Not Me._credentialSetting.Validate(ValidationErrors) Then
                        For Each e As Valvivio.ValvivioValidationError In ValidationErrors
                            For Each PropertyName As String In e.PropertyNames
                                If Not returnValue.ContainsKey(PropertyName) Then
                                    Dim soloException = New ValidationException($"{Me._credentialSetting.ToString} {e.ErrorMessage}")
                                    returnValue.Add(PropertyName, soloException)
                                End If
                            Next
                        Next
                    End If
                End If
            End If
        End If

        ' Empty both on success and when the role check fails or no setting is wrapped.
        Return returnValue
    End Function

#End Region


End Class
