' Fills a PersonWebViewModel from a posted person-edit form, reusing the model in the binding
' context when there is one. Navigation state is always copied; the ID is copied only while no
' saved person is loaded. What else is bound depends on role: general info and enrollments need
' Edit-People, or Add-People for a new person; optional field values need
' Edit-OptionalFieldValues; photo lists need a photo role. Indexed keys such as EnrolledSites[n]
' are walked from 0 upward until an index is missing. ApplyProperties then validates the collected
' values, and its errors become model-state errors that also choose which tab and expander the
' view reopens.
Imports System.Web.Mvc
Imports Valvivio

Public Class PersonWebViewModelModelBinder
    Implements IModelBinder

    Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel
        Dim cPerson As PersonWebViewModel

        ' The existing view model is reused so that its loaded Person, enrollments and optional
        ' fields can be matched against the posted entries; otherwise a blank one is created.
        If bindingContext.Model IsNot Nothing AndAlso TypeOf bindingContext.Model Is PersonWebViewModel Then
            cPerson = DirectCast(bindingContext.Model, PersonWebViewModel)
        Else
            cPerson = New PersonWebViewModel
        End If

        Dim cSelectedTab = Me.GetValue(Of String)(bindingContext, "SelectedTab")
        Dim cSelSiteOptFieldExpander = Me.GetValue(Of String)(bindingContext, "SelectedSiteOptFieldExpanderIndex")
        Dim cRefreshOnly = Me.GetValue(Of Boolean)(bindingContext, "RefreshOnly")

        ' A missing or unparsable ID reads as Guid.Empty.
        Dim cID = Me.GetValue(Of Guid)(bindingContext, "ID")

        ' The posted ID is taken only for an absent or new person, or while the model's ID is
        ' still Guid.Empty. A loaded person's identity is therefore never replaced by the form.
        If cPerson.Person Is Nothing OrElse cPerson.Person.IsNew OrElse cPerson.ID = Nothing Then
            cPerson.ID = cID
        End If

        ' These are set before any role check, so the view can restore its tab and expander state
        ' even for users who may edit nothing.
        cPerson.RefreshOnly = cRefreshOnly
        cPerson.SelectedSiteOptFieldExpanderIndex = cSelSiteOptFieldExpander
        cPerson.SelectedTab = cSelectedTab

        Dim cModelState As Dictionary(Of String, System.ComponentModel.DataAnnotations.ValidationException)

        ' cPerson.Person.IsNew is read only for Add-People when a person is set, and cPerson.Type
        ' only for EditVisitorsOnly. A user in EditVisitorsOnly is refused for any type that is
        ' not a visitor, even with other roles.
        If ((Web.HttpContext.Current.User.IsInRole("Edit-People")) OrElse (Web.HttpContext.Current.User.IsInRole("Add-People") AndAlso cPerson.Person IsNot Nothing AndAlso cPerson.Person.IsNew) OrElse Web.HttpContext.Current.User.IsInRole("Add-PersonPhotos") OrElse Web.HttpContext.Current.User.IsInRole("Delete-PersonPhotos") OrElse Web.HttpContext.Current.User.IsInRole("Edit-OptionalFieldValues")) AndAlso Not (Web.HttpContext.Current.User.IsInRole("EditVisitorsOnly") AndAlso Not cPerson.Type.IsVisitor) Then

            ' Read once here because both the general-info block and the photo block assign it.
            Dim cDefaultPhotoID = Me.GetValue(Of String)(bindingContext, "DefaultPhotoID")

            If Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (Web.HttpContext.Current.User.IsInRole("Add-People") AndAlso cPerson.Person IsNot Nothing AndAlso cPerson.Person.IsNew = True) Then

                Dim cCustomUniqueID = Me.GetValue(Of String)(bindingContext, "CustomUniqueIdentifier")
                Dim cGivenName = Me.GetValue(Of String)(bindingContext, "GivenName")
                Dim cSurname = Me.GetValue(Of String)(bindingContext, "Surname")
                Dim cComment = Me.GetValue(Of String)(bindingContext, "Comment")
                Dim cIsActive = Me.GetValue(Of Boolean)(bindingContext, "IsActive")
                Dim cAccess = Me.GetValue(Of Boolean)(bindingContext, "Accessibility")
                Dim cTypeId = Me.GetValue(Of Guid)(bindingContext, "TypeID")
                Dim cEmail = Me.GetValue(Of String)(bindingContext, "Email")

                ' ChangesMade is a comma-separated list of form key names; for example
                ' "GivenName,EnrolledSites[0].IsEnrolledInSite" splits into two entries. A missing
                ' value gives an empty array, so every Contains check below returns False.
                Dim cChangedIDs = Me.GetValue(Of String)(bindingContext, "ChangesMade")
                Dim cChangedIDArray = If(cChangedIDs IsNot Nothing, cChangedIDs.Split(","c), New String() {})

                ' Unlike the Person binder, values here are assigned without comparing them first;
                ' validation happens later in ApplyProperties.
                cPerson.ChangedIDs = cChangedIDArray
                '----Start--- General info ---------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                cPerson.CustomUniqueIdentifier = cCustomUniqueID
                cPerson.GivenName = cGivenName
                cPerson.Surname = cSurname

                If ApplicationSettings.AppSettings.MiddleNameEnabled Then
                    Dim cMiddleName = Me.GetValue(Of String)(bindingContext, "MiddleName")
                    cPerson.MiddleName = cMiddleName
                End If

                cPerson.Comment = cComment
                cPerson.IsActive = cIsActive
                cPerson.Accessibility = cAccess
                cPerson.TypeID = cTypeId
                cPerson.Email = cEmail


                cPerson.DefaultPhotoID = cDefaultPhotoID

                Dim isFirstEnrolledSite As Boolean = True

                Dim iEnrollmentIndex As Integer = 0

                ' Keys are probed by substring on the request's parameter keys. The walk stops at
                ' the first index with no SiteID key, so entries must be numbered contiguously
                ' from 0; a gap ends the loop early.
                isFirstEnrolledSite = controllerContext.HttpContext.Request.Params.AllKeys.FirstOrDefault(Function(x) x.Contains($"EnrolledSites[{iEnrollmentIndex}].SiteEnrollment.SiteID")) IsNot Nothing

                While isFirstEnrolledSite
                    If isFirstEnrolledSite Then
                        'pickup all the changes
                        Dim siteID As Guid = Me.GetValue(Of Guid)(bindingContext, $"EnrolledSites[{iEnrollmentIndex}].SiteEnrollment.SiteID")
                        Dim siteEnrolled As Boolean = Me.GetValue(Of Boolean)(bindingContext, $"EnrolledSites[{iEnrollmentIndex}].IsEnrolledInSite")
                        ' A missing IntrusionUser reads as 0 and a missing IsEnrolledInSite as
                        ' False.
                        Dim intrusionUser = Me.GetValue(Of Integer)(bindingContext, $"EnrolledSites[{iEnrollmentIndex}].IntrusionUser")

                        ' Posted entries are matched to the person's enrollments by site ID, not
                        ' by position; a posted site with no matching enrollment is skipped.
                        Dim cSiteToUpdate = (From ps In cPerson.EnrolledSites Where ps.Site.ID = siteID).FirstOrDefault

                        'set the values for the current site
                        If cSiteToUpdate IsNot Nothing Then
                            ' WasChanged is true when either the intrusion-user key or the
                            ' enrolled key for this index appears in ChangesMade. The values are
                            ' copied whether or not they were flagged.
                            cSiteToUpdate.WasChanged = (cChangedIDArray.Contains($"EnrolledSites[{iEnrollmentIndex}].IntrusionUser") Or cChangedIDArray.Contains($"EnrolledSites[{iEnrollmentIndex}].IsEnrolledInSite"))
                            cSiteToUpdate.IsEnrolledInSite = siteEnrolled
                            cSiteToUpdate.IntrusionUser = intrusionUser
                        End If


                        ' The next probe must come after the increment; it alone decides whether
                        ' the loop continues.
                        iEnrollmentIndex += 1
                        isFirstEnrolledSite = controllerContext.HttpContext.Request.Params.AllKeys.FirstOrDefault(Function(x) x.Contains($"EnrolledSites[{iEnrollmentIndex}].SiteEnrollment.SiteID")) IsNot Nothing
                    End If

                End While

            End If

            ' Optional field values are bound independently of the general-info roles, so a user
            ' with only this role can still change them.
            If Web.HttpContext.Current.User.IsInRole("Edit-OptionalFieldValues") Then
                'Option fields available to all Sites
                Dim iIndex As Integer = 0
                Dim isFirstCommonField As Boolean = True

                ' ChangesMade is read again here because the general-info block above may not have
                ' run for this user.
                Dim cChangedIDs = Me.GetValue(Of String)(bindingContext, "ChangesMade")
                Dim cChangedIDArray = If(cChangedIDs IsNot Nothing, cChangedIDs.Split(","c), New String() {})

                cPerson.ChangedIDs = cChangedIDArray

                'determine which common optional fields were changed under the item title
                While isFirstCommonField
                    ' The probe sits at the top of the loop, so with no CommonFields[0] key the
                    ' body never runs and iIndex stays 0.
                    isFirstCommonField = controllerContext.HttpContext.Request.Params.AllKeys.FirstOrDefault(Function(x) x.Contains($"CommonFields[{iIndex}].OptionalField.ID")) IsNot Nothing

                    If isFirstCommonField = True Then
                        Dim optionFieldID As Guid = Me.GetValue(Of Guid)(bindingContext, $"CommonFields[{iIndex}].OptionalField.ID")
                        Dim optionFieldVal As String = Me.GetValue(Of String)(bindingContext, $"CommonFields[{iIndex}].Value")

                        ' Posted common fields are matched to the model's fields by
                        ' OptionalFieldID rather than by index.
                        Dim cCommonFieldToUpdate = (From cOptField In cPerson.CommonFields Where Object.Equals(cOptField.OptionalFieldID, optionFieldID) = True).FirstOrDefault

                        If cCommonFieldToUpdate Is Nothing Then
                            Dim cCommonFieldToAdd As New PersonOptionalFieldViewModel With {
                                .OptionalFieldID = optionFieldID,
                                .Person = cPerson.Person
                            }
                        End If

                        If cCommonFieldToUpdate IsNot Nothing Then
                            cCommonFieldToUpdate.Value = optionFieldVal
                            ' A field counts as changed only when its exact key, e.g.
                            ' "CommonFields[2].Value", is listed in ChangesMade.
                            cCommonFieldToUpdate.WasChanged = cChangedIDArray.Contains($"CommonFields[{iIndex}].Value")
                        End If
                        iIndex += 1
                    End If
                End While

                'Option field specific to a Site
                Dim iEnrollIndex As Integer = 0
                Dim isFirstSiteField As Boolean = True
                Dim isFirstEnrolledSite As Boolean = True

                'Determine which site specific optional fields were changed under the item title
                While isFirstEnrolledSite
                    ' This probe needs an exact Site.ID key, whereas the enrollment loop above
                    ' probes SiteEnrollment.SiteID by substring.
                    isFirstEnrolledSite = controllerContext.HttpContext.Request.Params.AllKeys.Contains($"EnrolledSites[{iEnrollIndex}].Site.ID")

                    If isFirstEnrolledSite = True Then
                        Dim cSiteID = Me.GetValue(Of Guid)(bindingContext, $"EnrolledSites[{iEnrollIndex}].Site.ID")
                        Dim cEnrollment = (From se In cPerson.EnrolledSites Where se.Site.ID = cSiteID).FirstOrDefault

                        ' When no enrollment matches the posted site ID, that site's fields are
                        ' skipped entirely.
                        If cEnrollment IsNot Nothing Then
                            Dim iSiteFieldIndex As Integer = 0

                            ' The inner walk is driven by the Value key, while the field's
                            ' identity comes from the OptionalField.ID key at the same index; a
                            ' missing ID reads as Guid.Empty.
                            isFirstSiteField = controllerContext.HttpContext.Request.Params.AllKeys.FirstOrDefault(Function(x) x.Contains($"EnrolledSites[{iEnrollIndex}].SiteFields[{iSiteFieldIndex}].Value")) IsNot Nothing

                            While isFirstSiteField
                                Dim optionFieldID As Guid = Me.GetValue(Of Guid)(bindingContext, $"EnrolledSites[{iEnrollIndex}].SiteFields[{iSiteFieldIndex}].OptionalField.ID")
                                Dim optionFieldVal As String = Me.GetValue(Of String)(bindingContext, $"EnrolledSites[{iEnrollIndex}].SiteFields[{iSiteFieldIndex}].Value")

                                Dim isChanged As Boolean = cChangedIDArray.Contains($"EnrolledSites[{iEnrollIndex}].SiteFields[{iSiteFieldIndex}].Value")

                                ' Within an enrollment, site fields are matched by
                                ' OptionalFieldID.
                                Dim cSiteFieldToChange = (From sOptField In cEnrollment.SiteFields Where Object.Equals(sOptField.OptionalFieldID, optionFieldID) = True).FirstOrDefault

                                'if the optional field does not yet exist as an optional field for this user, then create one.
                                If cSiteFieldToChange Is Nothing Then
                                    Dim cSiteFieldToAdd As New PersonOptionalFieldViewModel With {
                                        .Person = cPerson.Person,
                                        .Site = cEnrollment.Site,
                                        .OptionalFieldID = optionFieldID,
                                        .WasChanged = isChanged
                                    }
                                End If

                                'if an optional field with the same ID as the optional field that was changed exists in the list, then update it with the changed value
                                If cSiteFieldToChange IsNot Nothing Then
                                    cSiteFieldToChange.Value = optionFieldVal
                                    cSiteFieldToChange.WasChanged = isChanged
                                End If

                                iSiteFieldIndex += 1
                                isFirstSiteField = controllerContext.HttpContext.Request.Params.AllKeys.FirstOrDefault(Function(x) x.Contains($"EnrolledSites[{iEnrollIndex}].SiteFields[{iSiteFieldIndex}].Value")) IsNot Nothing
                            End While
                        End If

                        ' The index advances outside the enrollment check, so an unmatched site
                        ' still moves the walk forward and the loop ends at the first missing
                        ' index.
                        iEnrollIndex += 1
                    End If
                End While
            End If


            If Web.HttpContext.Current.User.IsInRole("Add-PersonPhotos") Or Web.HttpContext.Current.User.IsInRole("Delete-PersonPhotos") Then


                Dim removedPhotos As New List(Of Guid)
                Dim addedTempPhotos As New List(Of String)


                ' Each entry is either the Guid of a saved photo or the name of a temporary upload
                ' file.
                Dim removedphotoIDs As String() = Me.GetValue(Of String())(bindingContext, "RemovedPhotoIDs")
                If removedphotoIDs IsNot Nothing Then
                    For Each removedPhotoString In removedphotoIDs
                        Dim testGuid As Guid
                        ' Entries that parse as a Guid are queued as saved photos to remove;
                        ' anything else is handled as a temporary file name.
                        If Guid.TryParse(removedPhotoString, testGuid) = True Then
                            removedPhotos.Add(testGuid)
                        Else
                            ' The pattern is anchored at both ends: one digit, an underscore, two
                            ' parts matching Utils.GUIDRegex joined by an underscore, then a dot
                            ' and a 3–4 letter extension. Only a name of that whole shape reaches
                            ' the deletion below.
                            Dim tempPhotoRegexStr = "^[0-9]_" + Utils.GUIDRegex + "_" + Utils.GUIDRegex + "\.[a-zA-Z]{3,4}$"
                            Dim tempPhotoRegex As New Text.RegularExpressions.Regex(tempPhotoRegexStr)

                            If tempPhotoRegex.IsMatch(removedPhotoString) = True Then
                                Dim strFilePath = IO.Path.Combine(Web.HttpContext.Current.Server.MapPath("~/TempImages"), removedPhotoString)
                                If IO.File.Exists(strFilePath) Then
                                    ' Temporary files are deleted during binding itself, before
                                    ' ApplyProperties runs and whatever the outcome of validation.
                                    IO.File.Delete(strFilePath)
                                End If
                            End If
                        End If
                    Next
                End If

                Dim addedPhotoIDs As String() = Me.GetValue(Of String())(bindingContext, "AddedPhotoIDs")
                If addedPhotoIDs IsNot Nothing Then
                    For Each addedPhoto In addedPhotoIDs
                        Dim tempPhotoRegexStr = "^[0-9]_" + Utils.GUIDRegex + "_" + Utils.GUIDRegex + "\.[a-zA-Z]{3,4}$"
                        Dim tempPhotoRegex As New Text.RegularExpressions.Regex(tempPhotoRegexStr)

                        ' An added name is kept only if it matches the same pattern and the file
                        ' still exists in TempImages; other names are dropped without an error.
                        If tempPhotoRegex.Match(addedPhoto).Success AndAlso IO.File.Exists(IO.Path.Combine(Web.HttpContext.Current.Server.MapPath("~/TempImages"), addedPhoto)) Then
                            addedTempPhotos.Add(addedPhoto)
                        End If
                    Next
                End If

                ' Both lists are replaced on every post and are empty when nothing usable was
                ' sent.
                cPerson.RemovedPhotoIDs = removedPhotos
                cPerson.AddedPhotoIDs = addedTempPhotos

                ' Assigned again here so users with only a photo role also get the posted default
                ' photo.
                cPerson.DefaultPhotoID = cDefaultPhotoID

            End If

            ' ApplyProperties returns a dictionary from field key to ValidationException; each
            ' entry becomes a model-state error under the same key.
            cModelState = cPerson.ApplyProperties

            If cModelState.Count > 0 Then
                For Each key In cModelState.Keys
                    bindingContext.ModelState.AddModelError(key, cModelState(key).Message)
                Next

                ' Only the first key in the dictionary's enumeration decides which tab reopens.
                If cModelState.Keys(0).Contains("CommonFields") Or cModelState.Keys(0).Contains("SiteFields") Then
                    cPerson.SelectedTab = "#optional-fields-tab"

                    If cModelState.Keys(0).Contains("SiteFields") Then
                        'find the index of the Expander that must be expanded
                        Dim r As New Text.RegularExpressions.Regex("\d+")
                        Dim index As Integer

                        ' The first digit run in the key becomes the expander index. For example,
                        ' "EnrolledSites[2].SiteFields[0].Value" gives 2, the enrollment's
                        ' position. A key with no digits leaves index at 0.
                        Integer.TryParse(r.Match(cModelState.Keys(0)).Value.ToString, index)
                        cPerson.SelectedSiteOptFieldExpanderIndex = index.ToString
                    End If
                ElseIf cModelState.Keys(0).Contains("Comment") Then
                    cPerson.SelectedTab = "#general-info-tab"
                ElseIf cModelState.Keys(0).Contains("EnrolledSites") Then
                    cPerson.SelectedTab = "#general-info-tab"
                End If

            End If
        ElseIf cPerson.Person IsNot Nothing AndAlso cPerson.Person.IsNew = False Then
            cPerson.Person.Refresh(False)
        End If

        Return cPerson
    End Function

    ''' <summary>
    ''' Same conversion as in PersonModelBinder: T's default is returned when the key is absent or
    ''' conversion throws.
    ''' </summary>
    Private Function GetValue(Of T)(bindingContext As ModelBindingContext, key As String) As T
        GetValue = Nothing
        Dim val = bindingContext.ValueProvider.GetValue(key)
        If val IsNot Nothing Then
            Try
                Return DirectCast(val.ConvertTo(GetType(T)), T)
            Catch ex As Exception

                Return Nothing
            End Try
        End If
    End Function
End Class
