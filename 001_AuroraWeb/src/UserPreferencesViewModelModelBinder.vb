' Builds a UserPreferencesViewModel from posted values, reusing a model already on the binding
' context or creating one. Posted flags and the return URL are copied as GetValue converts them,
' and the language code is mapped to a neutral culture. The posted site IDs are matched against
' the signed-in user's enrolled sites, so only those sites end up in PreferredSites.
#Region " Imports "

Imports System.Globalization
Imports System.Threading
Imports System.Web.Mvc
Imports Valvivio

#End Region

''' <summary>
''' Binder for UserPreferencesViewModel. Posted values are applied only when the current principal
''' is a ValvivioPrincipal; otherwise the model is returned without posted values applied.
''' </summary>
Public Class UserPreferencesViewModelModelBinder
    Implements IModelBinder
    Public Function BindModel(ByVal controllerContext As ControllerContext, ByVal bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel

        Dim model As UserPreferencesViewModel
        If (bindingContext.Model IsNot Nothing) AndAlso TypeOf bindingContext.Model Is UserPreferencesViewModel Then
            model = CType(bindingContext.Model, UserPreferencesViewModel)
        Else
            model = New UserPreferencesViewModel()
        End If
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then

            Dim refreshOnly = GetValue(Of Boolean)(bindingContext, "RefreshOnly")
            Dim language = GetValue(Of String)(bindingContext, "PreferredLanguage")
            Dim enrollNewPeopleInAllSites = GetValue(Of Boolean)(bindingContext, "EnrollNewPeopleInAllSites")
            Dim autoEnrollCredToAllPersonsSites = GetValue(Of Boolean)(bindingContext, "AutoEnrollCredToAllPersonsSites")
            Dim returnURL = GetValue(Of String)(bindingContext, "ReturnURL")

            Dim preferredSites = GetValue(Of String())(bindingContext, "PreferredSites")

            model.RefreshOnly = refreshOnly
            model.EnrollNewPeopleInAllSites = enrollNewPeopleInAllSites
            model.AutoEnrollCredToAllPersonsSites = autoEnrollCredToAllPersonsSites
            model.ReturnURL = returnURL

            'Change language if requested
            Select Case If(language, String.Empty).ToUpper()
                ' A null language becomes empty before ToUpper, and the match ignores case, so
                ' "fr" and "FR" both give French. Null, empty or any other code such as "DE" falls
                ' through to English.
                Case "FR"
                    model.PreferredLanguage = New CultureInfo("fr")
                Case "PT"
                    model.PreferredLanguage = New CultureInfo("pt")
                Case "ES"
                    model.PreferredLanguage = New CultureInfo("es")
                Case Else
                    model.PreferredLanguage = New CultureInfo("en")
            End Select

            ' The TypeOf check above guarantees this cast succeeds.
            Dim User = CType(Thread.CurrentPrincipal, ValvivioPrincipal)

            ' Cleared even when nothing is posted, so an empty post leaves no preferred sites.
            model.PreferredSites.Clear()
            If preferredSites IsNot Nothing Then
                For Each s In preferredSites
                    ' Each posted value must be Guid text; otherwise New Guid throws a
                    ' FormatException, and nothing here catches it.
                    Dim siteID = New Guid(s)
                    ' IDs not among the user's enrolled sites are dropped silently; an ID posted
                    ' twice adds the same site twice.
                    Dim site = User.EnrolledSites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteID))
                    If site IsNot Nothing Then model.PreferredSites.Add(site)
                Next
            End If

        End If

        Return model
    End Function

    ''' <summary>
    ''' Gives Default(T) when the key is missing or conversion throws, for example False for an
    ''' absent RefreshOnly.
    ''' </summary>
    Private Function GetValue(Of T)(ByVal bindingContext As ModelBindingContext,
                                          ByVal key As String) As T

        Dim result As T = Nothing

        Dim kvp = bindingContext.ValueProvider.GetValue(key)

        If kvp Is Nothing Then Return result

        Try
            result = CType(kvp.ConvertTo(GetType(T)), T)
        Catch ex As Exception
            result = Nothing
        End Try

        Return result

    End Function

    Friend Shared Function GetDate(ByVal bindingContext As ModelBindingContext,
                                   ByVal key As String) As Date?

        ' Parses with en-US and the three listed formats only; a missing key, empty text or any
        ' other layout gives Nothing with no model error recorded.
        Dim result As Date? = Nothing
        Dim kvp = bindingContext.ValueProvider.GetValue(key)

        Dim formats As String() = {"MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy H:mm:ss"}
        If kvp Is Nothing Then Return result

        Try
            result = DateTime.ParseExact(CType(kvp.ConvertTo(GetType(String)), String), formats, New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None)
        Catch ex As Exception
            result = Nothing
        End Try

        Return result

    End Function
End Class
