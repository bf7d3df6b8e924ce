Imports Valvivio
Imports System.Text
Imports System.Threading
Imports AuroraWeb.HtmlHelpers

''' <summary>
''' Holds one person search and pages through its results. The page and page size are checked
''' against the result count.
''' </summary>
Public Class PeopleSearchViewModel

#Region "Private Variables"

#Region "Paging Properties"

    ''' <summary>
    ''' This value represents the number of people talken on the first page with each page after that containing the same number of people. 
    ''' This number should be as big as the biggest permissible option or the biggest value stored in the web.config file.
    ''' If it is too small (smaller than the number of people displayed on any given page) it will take on the value of the number of people of the page
    ''' </summary>
    Private _pageSizeTarget As Object = 10

    ''' <summary>
    ''' Both paging fields are held as Object, so comparisons and arithmetic on them are late-bound.
    ''' </summary>
    Private _page As Object = 1

#End Region

    Private _people As IEnumerable(Of Person)

    ''' <summary>
    ''' filled by the PeopleSearchViewModel.People Property
    ''' </summary>
    Private _filteredPeople As List(Of Person)

    'Keeps track of whether the number has already been calculated
    Private _searchResultsCount As Integer = -1

#End Region

#Region "Public Poperties"
    Public Property Page() As Integer
        Get
            Dim pageNum As Integer = _page
            ' A page past the last available page resets the stored page to 1. For example, page 5
            ' becomes 1 after a new search that yields 2 pages.
            If _page > PageNumberOptions.Count Then
                _page = 1
            End If

            ' Zero or a negative page is read as 1, but the stored value is left unchanged.
            If _page > 0 Then
                pageNum = _page
            Else
                pageNum = 1
            End If
            Return pageNum
        End Get
        Set(ByVal value As Integer)
            _page = value
        End Set
    End Property
    Public Property PageSize() As Integer
        Get
            Return _pageSizeTarget
        End Get
        Set(ByVal value As Integer)
            ' Sizes of zero or below are ignored, so PageSize never reaches zero and the division
            ' in PageNumberOptions stays valid.
            If (value > 0) Then
                _pageSizeTarget = value
            End If

        End Set
    End Property
    Private _searchCriteria As PersonSearchCriteriaViewModel

    Public Property SearchCriteria() As PersonSearchCriteriaViewModel
        Get
            If _searchCriteria Is Nothing Then
                _searchCriteria = New PersonSearchCriteriaViewModel
            End If
            Return _searchCriteria
        End Get
        Set(ByVal value As PersonSearchCriteriaViewModel)
            _searchCriteria = value
        End Set
    End Property

    ''' <summary>
    ''' These will be used on the *Page (not the PageSearch User Control) in the Repeater below the People Gridview
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property PeoplePagingMetaData() As String
        Get
            ' Gives first index, last index and total. For example, 25 results on page 2 with size
            ' 10 give 11, 20 and 25. The first index is 0 when nothing is taken.
            Return String.Format(AuroraWebExtensions.RetrieveResource("PersonPagingMetaData"), If(Me.NumPeopleTaken > 0, Me.NumPeopleSkipped + 1, 0), Me.NumPeopleSkipped + If(Me.People Is Nothing, 0, Me.People.Count), Me.SearchResultsCount)
        End Get
    End Property

    ''' <summary>
    ''' Calculates the appropriate number of people to skip in the search results based on the Page and PageSize properties.
    ''' Checks if the number of people in the search results is larger than the PageSize. If not, nobody is skipped.
    ''' </summary>
    Public ReadOnly Property NumPeopleSkipped() As Integer
        Get
            Dim skip = 0
            If _people IsNot Nothing Then
                ' When all results fit on one page, nobody is skipped whatever Page says.
                If _people.Count > _pageSizeTarget Then
                    skip = _pageSizeTarget * (Page - 1)
                Else
                    skip = 0
                End If

            End If
            Return skip
        End Get
    End Property

    ''' <summary>
    ''' Calculates the appropriate number of people to return from the search results based on the PageSize property.
    ''' Checks if the number of people in the search results is larger than the PageSize. If not, the NumPeopleTaken is set to the number of people.
    ''' </summary>
    Public ReadOnly Property NumPeopleTaken() As Integer
        Get
            Dim take = 0
            If _people IsNot Nothing Then
                ' When there are more results than the page size, a full page size is taken. On
                ' the last page, Take stops at the end of the results.
                If (_people.Count > _pageSizeTarget) Then
                    take = _pageSizeTarget
                Else
                    take = _people.Count
                End If

            End If
            Return take
        End Get
    End Property


    ''' <summary>
    ''' The resulting people from searching the database.
    ''' </summary>
    Public Property People() As IEnumerable(Of Person)
        Get 'Returns the People in the result (accounts for paging)
            If _filteredPeople Is Nothing AndAlso _people IsNot Nothing Then
                ' The page is cached until People is set or GetPeople runs. Changing Page or
                ' PageSize afterwards does not rebuild it.
                _filteredPeople = New List(Of Person)(From person In Me._people Skip (NumPeopleSkipped) Take (NumPeopleTaken))
            End If
            Return _filteredPeople
        End Get
        Set(ByVal value As IEnumerable(Of Person))
            _people = value
            ' The count and the page are worked out again for the new people.
            _searchResultsCount = -1
            _filteredPeople = Nothing
        End Set
    End Property

    ''' <summary>
    ''' The total number of people that meet the search criteria
    ''' </summary>
    Public ReadOnly Property SearchResultsCount() As Integer
        Get
            ' A count of -1 means not yet computed.
            If _searchResultsCount < 0 AndAlso _people IsNot Nothing Then 'Accounts for already calculated number of people for possible performance gain
                _searchResultsCount = _people.Count
            ElseIf _people Is Nothing Then
                _searchResultsCount = 0
            End If
            Return _searchResultsCount
        End Get
    End Property

    ''' <summary>
    ''' A list of the available page numbers to the search results - calculated by comparing the search results count and the existing PageSize
    ''' </summary>
    Public ReadOnly Property PageNumberOptions() As List(Of Int32)
        Get
            Dim pageNumbers As New List(Of Int32)
            If SearchResultsCount > 0 Then
                ' For example, 25 results with size 10 give Ceiling(2.5) = 3 pages.
                Dim numPages As Double = Math.Ceiling(CDbl(SearchResultsCount) / CDbl(PageSize))
                For i As Double = 1 To numPages
                    pageNumbers.Add(CInt(i))
                Next
                If pageNumbers.Count = 0 Then
                    pageNumbers.Add(1)
                End If
            Else
                ' There is always at least page 1, so the Page check has something to compare
                ' against.
                pageNumbers.Add(1) 'default to setting "page 1"
            End If

            Return pageNumbers
        End Get
    End Property

    ''' <summary>
    ''' A list of the available page sizes - also used to ensure proper calculation of available pages
    ''' </summary>
    Public ReadOnly Property PageSizeOptions() As List(Of Int32)
        Get
            ' Assigns the implicit return variable. Each call builds a new list of 10, 20, 30, 40,
            ' 50 and 60.
            PageSizeOptions = New List(Of Int32)
            For myItem = 10 To 60 Step 10
                PageSizeOptions.Add(myItem)
            Next
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Calls the GetPeople method with the created SearchCriteria.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetPeople()
        ' Without the View-People role, the previous results and count stay as they were.
        If (Thread.CurrentPrincipal.IsInRole("View-People")) Then
            _people = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).People.GetPeople(Me.SearchCriteria.PersonSearchCriteria)
            _searchResultsCount = _people.Count
            _filteredPeople = Nothing
        End If
    End Sub

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder

        ' Lists every public property of the criteria, then the paging values, one per line, each
        ' ending in an HTML line break.
        For Each info As Reflection.PropertyInfo In Me.SearchCriteria.GetType.GetProperties
            Dim val = info.GetValue(Me.SearchCriteria, Nothing)
            If val IsNot Nothing Then
                sb.AppendLine(String.Format("{0}: {1} {2}", info.Name, val.ToString, "<br />"))
            Else
                sb.AppendLine(String.Format("{0}: {1} {2}", info.Name, "", "<br />"))
            End If
        Next

        sb.AppendLine(String.Format("{0}: {1} {2}", NameOf(NumPeopleSkipped), Me.NumPeopleSkipped.ToString, "<br />"))
        sb.AppendLine(String.Format("{0}: {1} {2}", NameOf(NumPeopleTaken), Me.NumPeopleTaken.ToString, "<br />"))
        sb.AppendLine(String.Format("{0}: {1} {2}", NameOf(Page), Me.Page.ToString, "<br />"))
        sb.AppendLine(String.Format("{0}: {1} {2}", NameOf(PageSize), Me.PageSize.ToString, "<br />"))

        Return sb.ToString
    End Function

#End Region

#Region "Constructors"

    Public Sub New()
    End Sub

    Public Sub New(ByVal searchCriteria As PersonSearchCriteriaViewModel)
        _searchCriteria = searchCriteria
    End Sub

#End Region


End Class
