' Applies posted form values onto the Credential already held in bindingContext.Model instead of
' creating a new object, and returns that same instance. Changes are made only for users in the
' "Edit-Credentials" role; otherwise the model comes back untouched. Fields are read through
' GetValue, each indexed SettingsBySite[i] row is used to add, update or remove one per-site
' setting, and any existing site setting not named by a posted row is then removed.
' ValidationExceptions thrown by setters become ModelState errors keyed by the form field, so the
' caller can check ModelState after binding.
Imports System.Web.Mvc
Imports Valvivio

Public Class CredentialModelBinder : Implements IModelBinder

#Region "Base Interface"

    Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel

        Dim form = controllerContext.HttpContext.Request.Form
        ' Binding edits the instance already present in bindingContext.Model; nothing new is
        ' constructed here.
        Dim Credential As Credential = TryCast(bindingContext.Model, Credential)
        If Web.HttpContext.Current.User.IsInRole("Edit-Credentials") Then

            Dim cardNumber As String = GetValue(Of String)(bindingContext, "cardNumber")
            ' An absent or unconvertible PIN binds as 0 through GetValue's default.
            Dim PinNumber As UInteger = GetValue(Of UInteger)(bindingContext, "PINNumber")
            Dim description As String = GetValue(Of String)(bindingContext, "Description")
            Dim active As Boolean = GetValue(Of Boolean)(bindingContext, "IsActive")
            ' Assigning only on change means setter validation runs only for fields the user
            ' actually edited.
            If active <> Credential.IsActive Then
                Try
                    Credential.IsActive = active
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("IsActive", ex.Message)
                End Try

            End If

            'if we have temp user settings, we need to know if different sites are being modified
            'if they are, then we should remove the settings that don't apply anymore instead of updating them
            Dim accountedSites As New List(Of Guid)

            Dim i As Integer = 0
            Dim hasMore As Boolean = True
            ' Rows are read by consecutive index and the loop stops at the first index with no
            ' matching IsTemporary key. For example, if rows 0, 1 and 3 are posted, rows 0 and 1
            ' are handled, the loop stops at 2, and row 3 is never read.
            While hasMore
                hasMore = (From k As String In controllerContext.HttpContext.Request.Params.AllKeys Where k.Contains($"SettingsBySite[{i}].IsTemporary")).FirstOrDefault() IsNot Nothing
                If hasMore Then
                    Dim isTemporary As Boolean = GetValue(Of Boolean)(bindingContext, $"SettingsBySite[{i}].IsTemporary")
                    Dim limitedUses As UInteger? = GetValue(Of UInteger?)(bindingContext, $"SettingsBySite[{i}].LimitedUses")
                    Dim ValidFrom As Date? = GetValue(Of Date?)(bindingContext, $"SettingsBySite[{i}].ValidFrom")
                    Dim ValidTo As Date? = GetValue(Of Date?)(bindingContext, $"SettingsBySite[{i}].ValidTo")
                    Dim TemporaryGroupId As Guid = GetValue(Of Guid)(bindingContext, $"SettingsBySite[{i}].TemporaryGroup")
                    Dim credentialId As Guid = GetValue(Of Guid)(bindingContext, $"SettingsBySite[{i}].Credential.ID")
                    Dim siteId As Guid = GetValue(Of Guid)(bindingContext, $"SettingsBySite[{i}].Site.ID")
                    Dim markedForDeletion As Boolean = GetValue(Of Boolean)(bindingContext, $"SettingsBySite[{i}].MarkedForDeletion")
                    ' Only sites recorded here escape the removal pass after the loop, so a row
                    ' with an empty site id does not protect any existing setting.
                    If siteId <> Guid.Empty Then accountedSites.Add(siteId)

                    Dim credId As Guid = GetValue(Of Guid)(bindingContext, "ID")

                    ' A row is matched to an existing setting by site id alone.
                    Dim credSettings As CredentialSettingsBySite = (From cs In Credential.SettingsBySite Where cs.Site.ID = siteId).FirstOrDefault

                    ' A site not yet on the credential is added only if it is one of the current
                    ' principal's Sites; otherwise credSettings stays Nothing and the row is
                    ' skipped. MarkedForDeletion only acts on settings that already exist.
                    If IsNothing(credSettings) Then
                        Dim site As Site = (From s As Site In CType(Web.HttpContext.Current.User, ValvivioPrincipal).Sites Where s.ID = siteId).FirstOrDefault

                        If Not IsNothing(site) Then
                            credSettings = Credential.AddToSite(site)
                        End If
                    ElseIf markedForDeletion Then
                        ' Setting credSettings to Nothing skips all later updates for this row.
                        Credential.RemoveFromSite(credSettings.Site)
                        credSettings = Nothing
                    End If
                    If Not IsNothing(credSettings) Then
                        If credSettings.IsTemporary <> isTemporary Then credSettings.IsTemporary = isTemporary


                        ' A lifted <> on nullable dates yields Nothing when either side is empty,
                        ' which OrElse treats as False, so the explicit HasValue clauses catch a
                        ' value being set or cleared. Both dates go through SetTemporaryDateRange
                        ' together, so a change to either one resets both.
                        If (credSettings.ValidFrom.HasValue And Not ValidFrom.HasValue) OrElse (Not credSettings.ValidFrom.HasValue And ValidFrom.HasValue) OrElse credSettings.ValidFrom <> ValidFrom _
                            OrElse (credSettings.ValidTo.HasValue And Not ValidTo.HasValue) OrElse (Not credSettings.ValidTo.HasValue And ValidTo.HasValue) OrElse credSettings.ValidTo <> ValidTo Then
                            Try

                                credSettings.SetTemporaryDateRange(ValidFrom, ValidTo)
                            Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                                bindingContext.ModelState.AddModelError($"SettingsBySite[{i}].ValidFrom", ex.Message)
                                bindingContext.ModelState.AddModelError($"SettingsBySite[{i}].ValidTo", ex.Message)
                            End Try

                        End If


                        ' Because AndAlso binds tighter than OrElse, the last clause alone holds
                        ' whenever no group is stored or the ids differ. The lookup is limited to
                        ' the site's groups, so an unknown or empty id clears TemporaryGroup.
                        If (Not IsNothing(credSettings.TemporaryGroup)) AndAlso TemporaryGroupId = Guid.Empty OrElse (IsNothing(credSettings.TemporaryGroup) AndAlso TemporaryGroupId <> Guid.Empty) OrElse (IsNothing(credSettings.TemporaryGroup) OrElse Not TemporaryGroupId.Equals(credSettings.TemporaryGroup.ID)) Then
                            Dim tempGroup As Group = (From grp As Group In credSettings.Site.Groups Where grp.ID = TemporaryGroupId).FirstOrDefault
                            credSettings.TemporaryGroup = tempGroup
                        End If

                        ' Uses the same nullable comparison pattern as the date check above.
                        If (credSettings.LimitedUses.HasValue And Not limitedUses.HasValue) OrElse (Not credSettings.LimitedUses.HasValue And limitedUses.HasValue) OrElse credSettings.LimitedUses <> limitedUses Then
                            Try
                                ' LimitedUses is stored as Integer?, so the posted UInteger? is
                                ' converted before assignment.
                                credSettings.LimitedUses = CType(limitedUses, Integer?)
                            Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                                bindingContext.ModelState.AddModelError($"SettingsBySite[{i}].LimitedUses", ex.Message)
                            End Try

                        End If


                        ' A setting is forced to temporary when any temporary attribute is
                        ' present, even if IsTemporary was posted unchecked. For example,
                        ' LimitedUses 5 with no dates makes doIsTemp True. An empty LimitedUses
                        ' makes the comparison Nothing, which the If treats as False.
                        If credSettings.IsTemporary = False Then
                            Dim doIsTemp As Boolean? = credSettings.LimitedUses > 0
                            doIsTemp = If(credSettings.ValidFrom.HasValue Or credSettings.ValidTo.HasValue, True, doIsTemp)
                            doIsTemp = If(Not IsNothing(credSettings.TemporaryGroup), True, doIsTemp)
                            If doIsTemp Then credSettings.IsTemporary = True
                        End If

                        ' Assigned groups arrive as a Guid array under a key built from the
                        ' credential ID and the site ID. Ids that are not groups of this site are
                        ' dropped.
                        Dim assignedGroups As Guid() = GetValue(Of Guid())(bindingContext, $"AssignedGroups_{credId}_{credSettings.Site.ID}")
                        Dim groups As New List(Of Group)
                        If Not assignedGroups Is Nothing AndAlso assignedGroups.Count > 0 Then
                            For Each grpId As Guid In assignedGroups
                                Dim grp As Group = (From g As Group In credSettings.Site.Groups Where g.ID = grpId).FirstOrDefault
                                If grp IsNot Nothing Then groups.Add(grp)
                            Next

                            ' ToList takes a snapshot, so removing groups does not alter the
                            ' collection being enumerated.
                            For Each g As Group In credSettings.AssignedGroups.ToList
                                If Not groups.Contains(g) Then
                                    credSettings.AssignedGroups.Remove(g)
                                End If
                            Next
                            For Each g As Group In groups
                                If Not credSettings.AssignedGroups.Contains(g) Then
                                    credSettings.AssignedGroups.Add(g)
                                End If
                            Next
                        Else
                            ' When no groups are posted, all groups are cleared and an error is
                            ' recorded, but the rest of the row still stands.
                            For Each g As Group In credSettings.AssignedGroups.ToList
                                credSettings.AssignedGroups.Remove(g)
                            Next
                            bindingContext.ModelState.AddModelError($"SettingsBySite[{i}].AssignedGroups", "Please provide a group for this site")
                        End If
                    End If
                    i += 1
                End If
            End While

            ' Settings whose site matched no posted row are removed from the credential.
            For Each cs As CredentialSettingsBySite In Credential.SettingsBySite
                Dim accounted As Boolean = False
                For Each id As Guid In accountedSites
                    If id.Equals(cs.Site.ID) Then
                        accounted = True
                        Exit For

                    End If
                Next
                If Not accounted Then Credential.RemoveFromSite(cs.Site)
            Next

            ' The card number can only change while the credential is new.
            If Credential.IsNew AndAlso cardNumber <> Credential.CardNumber Then
                Try
                    Credential.CardNumber = cardNumber
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("CardNumber", ex.Message)
                End Try
            End If


            ' Only Administrator or Master users, who must already hold Edit-Credentials, may
            ' change the PIN.
            If Web.HttpContext.Current.User.IsInRole("Administrator") _
       OrElse Web.HttpContext.Current.User.IsInRole("Master") Then

                ' With the default of 0, a missing PIN field counts as a change against any
                ' nonzero stored PIN.
                If CLng(PinNumber) <> Credential.PINNumber Then
                    Try
                        Credential.PINNumber = PinNumber
                    Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                        bindingContext.ModelState.AddModelError("PINNumber", ex.Message)
                    End Try
                End If

            End If
            If description <> Credential.Description Then
                Try
                    Credential.Description = description
                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                    bindingContext.ModelState.AddModelError("Description", ex.Message)
                End Try
            End If
        End If

        ' Any validation failures remain in bindingContext.ModelState alongside the returned
        ' instance.
        Return Credential


    End Function

#End Region

#Region "Methods"
    ''' <summary>
    ''' Reads a key from the value provider and converts it to T. A missing key returns T's default
    ''' (Nothing, 0, False or Guid.Empty). A failed conversion, such as "abc" for UInteger, also
    ''' returns the default and records the exception message under that key.
    ''' </summary>
    Private Function GetValue(Of T)(bindingContext As ModelBindingContext, key As String) As T

        Dim value As T = Nothing
        Dim result As ValueProviderResult = bindingContext.ValueProvider.GetValue(key)
        If result IsNot Nothing Then

            Try
                value = DirectCast(result.ConvertTo(GetType(T)), T)
            Catch ex As Exception
                value = Nothing
                bindingContext.ModelState.AddModelError(key, ex.Message)
            End Try
        End If

        Return value
    End Function

#End Region

End Class
