' Binds a posted credential edit form onto a CredentialWebViewModel, reusing the model already in
' the binding context or creating one. Only callers holding the right roles get any fields copied.
' The top-level fields are read first, then each indexed SettingsBySite block is merged into the
' per-site settings the view model already holds. A copy-between-sites request is recorded next.
' Last, ApplyProperties runs, and each error it returns becomes a ModelState error. GetValue and
' GetDate turn missing or unconvertible values into defaults, so the binder itself never throws on
' bad input.
Imports System.App_GlobalResources
Imports System.Web, System
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations
Imports Valvivio
Imports Valvivio.Enums

''' <summary>
''' Class that represent the Credential Web Model Binder which performs model 
''' binding for the input parameters to web based ViewModel.
''' </summary>
Public Class CredentialWebViewModelModelBinder
    Implements IModelBinder
    ''' <summary>
    ''' If the role checks fail, the model is returned exactly as it was found: no request values
    ''' are read, ApplyProperties is not called and no ModelState errors are added.
    ''' </summary>
    Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel
        Dim viewModel As CredentialWebViewModel
        'get the view model
        If bindingContext.Model IsNot Nothing AndAlso TypeOf bindingContext.Model Is CredentialWebViewModel Then
            viewModel = TryCast(bindingContext.Model, CredentialWebViewModel)
        Else
            viewModel = New CredentialWebViewModel()
        End If
        'only configure if user have properly credentials
        If Threading.Thread.CurrentPrincipal.IsInRole("Edit-Credentials") OrElse (HttpContext.Current.User.IsInRole("Add-Credentials") And viewModel.Credential.IsNew) Then
            'if a visitor, then only configure credential if not an employee type of credential
            If Not (HttpContext.Current.User.IsInRole("EditVisitorsOnly") And Not viewModel.Parent.Type.IsVisitor) Then 'not authorized to edit the credential of employee type
                Dim RefreshOnly As Boolean = GetValue(Of Boolean)(bindingContext, "RefreshOnly")
                Dim CardFormatID As Guid = GetValue(Of Guid)(bindingContext, "CardFormatID")
                Dim CredentialID As Guid = GetValue(Of Guid)(bindingContext, "CredentialID")
                Dim PINNumber As Integer = GetValue(Of Integer)(bindingContext, "PINNumber")
                Dim Description As String = GetValue(Of String)(bindingContext, "Description")
                Dim IsActive As Boolean = GetValue(Of Boolean)(bindingContext, "IsActive")
                Dim HasLockdownAccess As Boolean = GetValue(Of Boolean)(bindingContext, "HasLockdownAccess")
                Dim SelectedSiteIndex As String = GetValue(Of String)(bindingContext, "SelectedSiteIndex")
                Dim sChangesMade As String = GetValue(Of String)(bindingContext, "ChangesMade")
                ' ChangesMade is a comma-separated list of client field IDs, for example
                ' "SettingsBySite[0].ValidTo,AssignedGroups_a_b", which splits into two entries. A
                ' missing value becomes an empty array, so the later Contains and StartsWith calls
                ' still work.
                Dim ChangesMade As String() = If(sChangesMade Is Nothing, New String() {}, sChangesMade.Split(","c))
                Dim IsNew As Boolean = viewModel.Credential.IsNew

                'assign properties
                viewModel.RefreshOnly = RefreshOnly
                viewModel.ChangedIDs = ChangesMade.ToList
                viewModel.IsActive = IsActive
                viewModel.HasLockdownAccess = HasLockdownAccess
                ' The posted CredentialID is trusted only for new credentials. An existing
                ' credential keeps its ID, although the posted value is still used below to build
                ' group field names.
                If IsNew Then viewModel.CredentialID = CredentialID
                ' The card format is set only once: when the model has none yet and a non-empty
                ' Guid was posted. A missing or unparsable CardFormatID reaches this line as
                ' Guid.Empty and is ignored.
                If viewModel.CardFormat Is Nothing And Not Object.Equals(CardFormatID, Guid.Empty) Then viewModel.CardFormatID = CardFormatID

                ' include permit card here
                If viewModel.Credential.Type = CredentialType.EmergencyInformation OrElse
                viewModel.Type = CredentialType.PivClass OrElse
                viewModel.Type = CredentialType.ScramblePAD OrElse
                (viewModel.Type = CredentialType.Aurora AndAlso viewModel.CardFormat IsNot Nothing AndAlso viewModel.CardFormat.FacilityCodeLength = 0) OrElse
                viewModel.Type = CredentialType.PermitCard Then
                    Dim CardNumber As String = GetValue(Of String)(bindingContext, "CardNumber")
                    viewModel.CardNumber = CardNumber
                Else
                    Dim BatchNumber As String = GetValue(Of String)(bindingContext, "BatchNumber")
                    Dim BatchCardNumber As String = GetValue(Of String)(bindingContext, "BatchCardNumber")
                    viewModel.BatchNumber = BatchNumber
                    viewModel.BatchCardNumber = BatchCardNumber
                End If
                viewModel.PINNumber = PINNumber
                viewModel.Description = Description

                'add credential settings by site (which stores temporary groups, temporary dates and times)
                Dim credentialSettingsBySiteToBeUpdated As New List(Of Guid)
                Dim index As Integer = 0
                Dim hastimezone As Boolean = True

                ' Site blocks are read from index 0 upward, and the loop stops at the first index
                ' with no IsTemporary key in the request. If blocks 0, 1 and 3 are posted, block 3
                ' is never read.
                While hastimezone
                    hastimezone = ((From allKey In controllerContext.HttpContext.Request.Params.AllKeys Where allKey.Contains(String.Format("SettingsBySite[{0}].IsTemporary", index)) Select allKey).FirstOrDefault IsNot Nothing)
                    If hastimezone Then
                        Dim IsTemporary As Boolean = GetValue(Of Boolean)(bindingContext, String.Format("SettingsBySite[{0}].IsTemporary", index))
                        Dim LimitedUses As Integer? = GetValue(Of Integer?)(bindingContext, String.Format("SettingsBySite[{0}].LimitedUses", index))
                        ' ValidFrom and ValidTo go through GetDate's fixed en-US formats, while
                        ' the separate date-only fields use the default converter.
                        Dim ValidFrom As Date? = GetDate(bindingContext, String.Format("SettingsBySite[{0}].ValidFrom", index))
                        Dim ValidTo As Date? = GetDate(bindingContext, String.Format("SettingsBySite[{0}].ValidTo", index))
                        Dim ValidFromDate As Date? = GetValue(Of Date?)(bindingContext, String.Format("SettingsBySite[{0}].ValidFromDate", index))
                        Dim ValidToDate As Date? = GetValue(Of Date?)(bindingContext, String.Format("SettingsBySite[{0}].ValidToDate", index))
                        Dim ValidFromTime As ValueProviderResult = bindingContext.ValueProvider.GetValue(String.Format("SettingsBySite[{0}].ValidFromTime", index))
                        Dim ValidToTime As ValueProviderResult = bindingContext.ValueProvider.GetValue(String.Format("SettingsBySite[{0}].ValidToTime", index))
                        Dim DeadboltOverrideEnabled As Boolean? = GetValue(Of Boolean?)(bindingContext, String.Format("SettingsBySite[{0}].EnableDeadboltOverride", index))
                        Dim Present2DoorToggleEnabled As Boolean? = GetValue(Of Boolean?)(bindingContext, String.Format("SettingsBySite[{0}].EnablePresent2DoorToggle", index))
                        Dim vTime As TimeSpan?
                        Dim vTime2 As TimeSpan?
                        ' RawValue holds every value posted under this name. The first value is
                        ' taken as hours and the second as minutes, so posted "8" and "30" give
                        ' 08:30. When the field is absent or empty, the result is a zero TimeSpan,
                        ' not Nothing.
                        If ValidFromTime IsNot Nothing AndAlso Not String.IsNullOrEmpty(ValidFromTime.AttemptedValue) Then
                            vTime = New TimeSpan(0, ValidFromTime.RawValue(0), ValidFromTime.RawValue(1), 0)
                        Else
                            vTime = New TimeSpan()
                        End If
                        If ValidToTime IsNot Nothing AndAlso Not String.IsNullOrEmpty(ValidToTime.AttemptedValue) Then
                            vTime2 = New TimeSpan(0, ValidToTime.RawValue(0), ValidToTime.RawValue(1), 0)
                        Else
                            vTime2 = New TimeSpan()
                        End If
                        Dim TemporaryGroupID As Guid = GetValue(Of Guid)(bindingContext, String.Format("SettingsBySite[{0}].TemporaryGroup", index))
                        Dim sCredentialID As Guid = GetValue(Of Guid)(bindingContext, String.Format("SettingsBySite[{0}].CredentialID", index))
                        Dim siteID As Guid = GetValue(Of Guid)(bindingContext, String.Format("SettingsBySite[{0}].SiteID", index))
                        Dim CredentialSiteSettingsIsAssignedToSite As Boolean = GetValue(Of Boolean)(bindingContext, String.Format("SettingsBySite[{0}].IsAssignedToSite", index))

                        'update credential settings by site
                        Dim credSettings = (From csbsvm In viewModel.SettingsBySite Where Object.Equals(csbsvm.Site.ID, siteID)).FirstOrDefault
                        If credSettings IsNot Nothing Then
                            If IsNew Then
                                credSettings.CredentialID = CredentialID
                            End If
                            ' Only change IDs prefixed with this block's index are kept.
                            ' "SettingsBySite[1]" does not match "SettingsBySite[12]…" because the
                            ' closing bracket is part of the prefix.
                            Dim updateIDs As New List(Of String)(From cid In ChangesMade Where cid.StartsWith(String.Format("SettingsBySite[{0}]", index)))
                            credSettings.UIIndex = index
                            credSettings.ChangedIDs = updateIDs.ToArray
                            credSettings.IsAssignedToSite = CredentialSiteSettingsIsAssignedToSite
                            credSettings.IsTemporary = IsTemporary
                            credSettings.ValidFrom = ValidFrom
                            credSettings.ValidTo = ValidTo
                            credSettings.ValidFromDate = ValidFromDate
                            credSettings.ValidToDate = ValidToDate
                            credSettings.ValidFromTime = vTime
                            credSettings.ValidToTime = vTime2
                            credSettings.TemporaryGroupID = TemporaryGroupID
                            credSettings.LimitedUses = LimitedUses
                            ' The deadbolt-override and present-to-door-toggle settings are copied
                            ' only for Aurora credentials. Other types keep their existing values.
                            If viewModel.Credential.Type = CredentialType.Aurora Then
                                credSettings.EnablePresent2DoorToggle = Present2DoorToggleEnabled
                                credSettings.EnableDeadboltOverride = DeadboltOverrideEnabled
                            End If
                            ' The group checkbox field is named from the posted CredentialID and
                            ' the site ID, e.g. AssignedGroups_{credential}_{site}. GroupsChanged
                            ' is true only when that exact name appears in ChangesMade.
                            Dim assignedGroupFieldID As String = String.Format("AssignedGroups_{0}_{1}", CredentialID, credSettings.Site.ID)
                            Dim assignedgroupids As Guid() = GetValue(Of Guid())(bindingContext, assignedGroupFieldID)
                            credSettings.GroupsChanged = ChangesMade.Contains(assignedGroupFieldID)
                            'assign checked groups
                            credSettings.AssignedGroupIDs.Clear()
                            If assignedgroupids IsNot Nothing AndAlso assignedgroupids.Count > 0 Then
                                For Each gID In assignedgroupids
                                    credSettings.AssignedGroupIDs.Add(gID)
                                Next
                            End If
                        End If
                        index += 1
                    End If
                End While 'keep going until the ajax-rendered timezone does not exist anymore

                'paste settings from a requested site into specified sites:
                Dim credentialSettingsToCopySiteID As Guid = GetValue(Of Guid)(bindingContext, "CredentialSiteSettingsToCopySiteID") 'this is the site to copy its settings to other sites
                ' The copy step runs only when a source site ID was posted. An empty Guid means no
                ' copy was requested.
                If Not Object.Equals(credentialSettingsToCopySiteID, Guid.Empty) Then
                    Dim groupPasteBehaviour As CopyBehaviourOptions? = GetValue(Of CopyBehaviourOptions?)(bindingContext, "GroupPasteBehaviour") 'group access paste behaviour
                    Dim tempOptionsPasteBehaviour As CopyBehaviourOptions? = GetValue(Of CopyBehaviourOptions?)(bindingContext, "TempOptionsPasteBehaviour") 'temporary access options paste behaviour
                    Dim bestPasteBehaviour As CopyBehaviourOptions? = GetValue(Of CopyBehaviourOptions?)(bindingContext, "BESTPasteBehaviour") 'BEST settings paste behaviour
                    ' The source is looked up by SiteID here, whereas the loop above matches on
                    ' Site.ID. If no settings match, no copy fields are set at all.
                    Dim settingsToCloneFrom = (From csbsvm In viewModel.SettingsBySite Where Object.Equals(csbsvm.SiteID, credentialSettingsToCopySiteID)).FirstOrDefault
                    Dim sitesToCopyUpdatedSettings As Guid() = GetValue(Of Guid())(bindingContext, "CopyCredentailSiteSettingsToSiteIDs") 'these are the sites to copy to
                    If settingsToCloneFrom IsNot Nothing Then
                        viewModel.SiteSettingsToCopy = settingsToCloneFrom
                        ' Any paste behaviour that is missing or cannot be converted falls back to
                        ' DoNotCopy.
                        viewModel.GroupPasteBehaviour = If(groupPasteBehaviour.HasValue, groupPasteBehaviour.Value, CopyBehaviourOptions.DoNotCopy)
                        viewModel.TempOptionsPasteBehaviour = If(tempOptionsPasteBehaviour.HasValue, tempOptionsPasteBehaviour.Value, CopyBehaviourOptions.DoNotCopy)
                        viewModel.BESTPasteBehaviour = If(bestPasteBehaviour.HasValue, bestPasteBehaviour.Value, CopyBehaviourOptions.DoNotCopy)
                        ' If no target sites are posted, CopyToSiteIDs keeps whatever value it
                        ' already had.
                        If sitesToCopyUpdatedSettings IsNot Nothing Then
                            viewModel.CopyToSiteIDs = sitesToCopyUpdatedSettings.ToList
                        End If
                    End If
                End If

                viewModel.SelectedSiteIndex = SelectedSiteIndex

                'apply properties to app layer via the viewModel
                Dim validationErrors As Dictionary(Of String, ValidationException) = viewModel.ApplyProperties
                For Each ex As KeyValuePair(Of String, ValidationException) In validationErrors
                    bindingContext.ModelState.AddModelError(ex.Key, ex.Value.Message)
                Next

                ' When a per-site value fails, the site tab to reopen is taken from the first
                ' error key, so the client shows the failing site.
                If validationErrors.Count > 0 Then
                    'carry to client object error binding for temporary timezone if failures occur
                    'clientProperty Id: SettingsBySite[index].PropertyName
                    If validationErrors.Keys(0).Contains("SettingsBySite") Then
                        ' Only the first error key decides which site tab is reopened. Its
                        ' index number is read from the key, e.g. SettingsBySite[3].ValidTo
                        ' selects 3. If no digit is found the index stays 0.
                        Dim regex As New System.Text.RegularExpressions.Regex("\d+")
                        Dim siteIndex As Integer
                        Int32.TryParse(regex.Match(validationErrors.Keys(0)).Value.ToString, siteIndex)
                        viewModel.SelectedSiteIndex = siteIndex.ToString
                    End If
                End If
            End If 'not authorized to edit the credential of employee type
        End If

        'return result
        Return viewModel
    End Function
    ''' <summary>
    ''' Returns T's default (Nothing, Guid.Empty, 0, False) when the key is missing or conversion
    ''' throws. For example, "abc" requested as Integer gives 0, so callers cannot tell a missing
    ''' value from a zero value.
    ''' </summary>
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
    ''' Returns Nothing when the key is missing or the text matches none of the formats; an empty
    ''' string also fails parsing and gives Nothing. The en-US culture is fixed, so the result does
    ''' not depend on the server's culture.
    ''' </summary>
    Friend Shared Function GetDate(bindingContext As ModelBindingContext, key As String) As Date?
        Dim result As Date?
        Dim value = bindingContext.ValueProvider.GetValue(key)
        ' Dates must be month-first. The first two formats need two-digit month and day, while the
        ' third allows single digits and a time. A day-first or ISO-ordered string fails.
        Dim formats() As String = {"MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy H:mm:ss"}
        If value IsNot Nothing Then
            Try
                result = Date.ParseExact(value.ConvertTo(GetType(String)), formats, New System.Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None)
            Catch ex As Exception
                result = Nothing
            End Try
        End If
        Return result
    End Function
End Class
