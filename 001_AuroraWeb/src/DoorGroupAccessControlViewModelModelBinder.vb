' Binds the door group-access page. Users with View-GroupAccessLevels get the selected site, group
' and panel copied. Users who also hold Edit-GroupAccessLevels get the time zone and, when the
' model resolves both a site and a group, the chosen reader IDs. The model is returned even when
' no role matches.
Imports System.App_GlobalResources
Imports System.Web
Imports System.Web.Mvc

''' <summary>
''' Class that represent the DoorGroupAccess Web ModelBinder which performs model binding 
''' for the input parameters to the web based DoorGroupAccessControlViewModel
''' </summary>
Public Class DoorGroupAccessControlViewModelModelBinder
    Implements IModelBinder
    Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel
        Dim viewModel As DoorGroupAccessControlViewModel
        'get the view model
        If bindingContext.Model IsNot Nothing AndAlso TypeOf bindingContext.Model Is DoorGroupAccessControlViewModel Then
            viewModel = TryCast(bindingContext.Model, DoorGroupAccessControlViewModel)
        Else
            viewModel = New DoorGroupAccessControlViewModel()
        End If

        ' Without the view role, nothing is read and the model is returned unchanged.
        If HttpContext.Current.User.IsInRole("View-GroupAccessLevels") Then
            'assign values
            Dim SelectedSiteID As Guid = GetValue(Of Guid)(bindingContext, "SelectedSiteID")
            Dim SelectedGroupID As Guid = GetValue(Of Guid)(bindingContext, "SelectedGroupID")
            Dim SelectedPanelID As Guid = GetValue(Of Guid)(bindingContext, "SelectedPanelID")

            viewModel.SelectedSiteID = SelectedSiteID
            viewModel.SelectedGroupID = SelectedGroupID
            viewModel.SelectedPanelID = SelectedPanelID

            ' Edit rights add the time zone and reader selection on top of the view fields already
            ' bound.
            If HttpContext.Current.User.IsInRole("Edit-GroupAccessLevels") Then
                'assign properties

                'reader selection
                Dim SelectedTimeZoneID As Guid = GetValue(Of Guid)(bindingContext, "SelectedTimeZoneID")
                viewModel.SelectedTimeZoneID = SelectedTimeZoneID

                ' The three IDs are assigned before this check, which reads SelectedSite and
                ' SelectedGroup. Readers are bound only when both are non-null.
                If viewModel.SelectedSite IsNot Nothing AndAlso viewModel.SelectedGroup IsNot Nothing Then
                    'door/reader details
                    Dim SelectedReaderIDs As Guid() = GetValue(Of Guid())(bindingContext, "SelectedReaderIDs")

                    ' If no reader IDs are posted, the existing list is kept. When they are
                    ' posted, the list is replaced by a new list copied from the array.
                    If SelectedReaderIDs IsNot Nothing Then viewModel.SelectedReaderIDs = New List(Of Guid)(SelectedReaderIDs)
                End If
            End If
        End If
        'return result
        Return viewModel
    End Function
    ''' <summary>
    ''' Gives T's default when the key is missing or conversion throws, so an absent ID becomes
    ''' Guid.Empty.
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
End Class
