' Backs a form that lets the signed-in user pick one of their sites. Both the site list and the
' selected site come from the ValvivioPrincipal on the current HTTP request, so the class works
' only inside a request whose user is that principal type. Setting SelectedSiteID resolves the
' site at once, and SelectedSite also looks it up lazily if no site is cached yet.
Imports Valvivio
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations

Public Class TimeZoneOptionsViewModel
    Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
        Get
            ' The cast throws if the current user is not a ValvivioPrincipal.
            Dim sites = CType(HttpContext.Current.User, ValvivioPrincipal).Sites

            ' A null or empty site list yields an empty list, not Nothing, so callers can
            ' enumerate the result without a null check.
            If sites IsNot Nothing AndAlso sites.Count > 0 Then
                Return sites.OrderBy(Function(s) s.Name)
            End If

            Return New List(Of Site)
        End Get
    End Property
    Private _selectedSiteID As Guid
    Private _selectedSite As Site
    Public Property SelectedSite As Site
        Get
            ' Comparing a Guid to Nothing tests for Guid.Empty, so no lookup happens until an ID
            ' has been set.
            If _selectedSite Is Nothing And Not _selectedSiteID = Nothing Then
                _selectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If

            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
        End Set
    End Property
    Public Property SelectedSiteID As Guid
        Get
            Return _selectedSiteID
        End Get
        Set(value As Guid)
            _selectedSiteID = value

            ' An empty ID keeps any previously cached site, while an ID matching no site sets the
            ' cached site to Nothing through FirstOrDefault.
            If Not _selectedSiteID = Nothing Then
                _selectedSite = CType(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID = _selectedSiteID)
            End If
        End Set
    End Property

    Public Sub New()
    End Sub
    Public Sub New(siteID As Guid)
        ' Goes through the property setter so the matching site is resolved immediately.
        SelectedSiteID = siteID
    End Sub
End Class
