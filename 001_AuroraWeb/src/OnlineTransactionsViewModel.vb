' Lists the current principal's sites sorted by name, keeps one selected site, and returns that
' site's transactions for the page. A site can be selected directly as an object or by ID; the ID
' is looked up in the principal's Sites, either at once when SelectedSiteID is set or later when
' SelectedSite is read. Transactions reads a per-site session value as the start of its time
' window. That value is written the first time the site's transactions are requested in the
' session.
Imports Valvivio
Imports System.Web

Public Class OnlineTransactionsViewModel

#Region "Private Variables"

    ''' <summary>
    ''' The selected site.
    ''' </summary> 
    Private _selectedSite As Site

    ''' <summary> 
    ''' The ID of the site to select. 
    ''' </summary> 
    Private _selectedSiteID As Guid
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' A list of the sites that the ManageSiteControlsViewModel may refer to.
    ''' </summary>
    Public ReadOnly Property SiteOptions As IEnumerable(Of Site)
        Get
            Dim res As IEnumerable(Of Site)
            Dim sps As WorkingSiteList = DirectCast(HttpContext.Current.User, ValvivioPrincipal).Sites
            If sps IsNot Nothing AndAlso sps.Count > 0 Then
                res = From s In sps Order By s.Name
            Else
                res = New List(Of Site)
            End If
            Return res
        End Get
    End Property

    Public ReadOnly Property Transactions As IEnumerable(Of Transaction)
        Get
            If SelectedSite IsNot Nothing Then
                Dim filterStartTime As Date
                ' The session key is "OnlineTransactions" plus the site ID. On the first read the
                ' current time is stored there, so this read and every later read return
                ' transactions from that moment up to ten seconds past now.
                If HttpContext.Current.Session("OnlineTransactions" & _selectedSite.ID.ToString) Is Nothing Then
                    filterStartTime = Now()
                    HttpContext.Current.Session("OnlineTransactions" & _selectedSite.ID.ToString) = filterStartTime
                Else
                    filterStartTime = DirectCast(HttpContext.Current.Session("OnlineTransactions" & _selectedSite.ID.ToString), Date)
                End If

                Return TransactionList.RetrieveSiteTransactions(_selectedSite.ID, filterStartTime, Now.AddSeconds(10))
            Else
                Return Nothing
            End If
        End Get

    End Property

    Public Property SelectedSite() As Site
        Get
            ' This is a lazy lookup for when only the ID was given. With an empty ID or no
            ' matching site, the result is Nothing.
            If _selectedSite Is Nothing And Not _selectedSiteID.Equals(Guid.Empty) Then
                _selectedSite = DirectCast(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
            End If
            Return _selectedSite
        End Get
        Set(ByVal value As Site)
            'Don't set the _selectedSiteID here because other sites may have the same ID.
            _selectedSite = value
        End Set
    End Property


    ''' <summary>
    ''' Changing this will automatically change the SelectedSite to match.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SelectedSiteID() As Guid
        Get
            Return _selectedSiteID
        End Get
        Set(ByVal value As Guid)
            _selectedSiteID = value
            ' An empty ID leaves whatever site was already selected in place.
            If Not _selectedSiteID.Equals(Guid.Empty) Then
                _selectedSite = DirectCast(HttpContext.Current.User, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) x.ID.Equals(_selectedSiteID))
            End If
        End Set
    End Property


#End Region

End Class
