Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlTypes
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq.Expressions
Imports System.Net.Mail
Imports System.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web, System
Imports System.Web.Mvc
Imports AuroraWeb.HtmlHelpers.AuroraWebExtensions
Imports Valvivio
Imports Valvivio.Enums

Namespace AuroraWeb
''' <summary>
''' Serves the person pages: search, creation, viewing and editing, deletion, photos, credentials,
''' mobile registration keys and visits. Actions that load a person get it through the signed-in
''' ValvivioPrincipal's People collection. They bind posted form values onto a view model, and they
''' call RejectChanges on the paths that do not persist, so pending edits do not stay on the person
''' object. Both class-level ValvivioAuthorize attributes apply to every action here, on top of each
''' action's own attribute.
''' </summary>
<ErrorHandlerLogging>
<ValvivioAuthorize(Roles:="IsWebEnabled")> _
<ValvivioAuthorize(Roles:="View-People, Add-People, Delete-People, Edit-People, Edit-OptionalFieldValues, Add-Credentials, View-Visits, Add-Visits, Edit-Visits")> _
Public Class PeopleController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Bounds for ImageSize.Normal. The placeholder is stretched to exactly 240x320. A stored photo
    ''' is instead shrunk in 5 percent steps until it fits inside 240 wide by 320 high.
    ''' </summary>
    Private _defaultWidth As Integer = 240
    Private _defaultHeight As Integer = 320
    ''' <summary>
    ''' Bounds for ImageSize.Small. They have about the same 3:4 shape as the normal bounds (50/67
    ''' is close to 240/320 = 0.75), so both sizes show a photo in a similar frame.
    ''' </summary>
    Private _smallWidth As Integer = 50
    Private _smallHeight As Integer = 67

    ''' <summary>
    ''' Caches the placeholder at its own size for this instance only. MVC normally creates a
    ''' controller per request, so this cache is reused only within one request, unlike the two
    ''' Shared caches below.
    ''' </summary>
    Private _fullSizeImageContent As Byte() = Nothing
    ''' <summary>
    ''' Caches the resized placeholders. These are Shared, so they are filled on first use and then
    ''' reused by every later request for the life of the application domain.
    ''' </summary>
    Private Shared _defaultImageContent As Byte() = Nothing
    Private Shared _smallDefaultImageContent As Byte() = Nothing

    ''' <summary>
    ''' Chooses the bounds that getImage applies. Small and Normal map to the small and default
    ''' width and height fields. Full has no bound, so the source size is kept.
    ''' </summary>
    Private Enum ImageSize
        Small
        Normal
        Full
    End Enum

    ''' <summary>
    ''' Displays an empty person search form.
    ''' </summary>
    ''' <returns>ActionResult of empty person search form</returns>
    ''' <remarks>Redirects to LogOn page if User is not authenticated</remarks>
    <ValvivioAuthorize(Roles:="View-People")> _
    Function People() As ActionResult
        ' An unauthenticated user is sent to Account/LogOn. Otherwise an empty search model is
        ' rendered with the Search view, since no view is named after this action.
        If User.Identity.IsAuthenticated Then
            Dim viewmodel As New PeopleSearchViewModel()
            Return View("Search", viewmodel)
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function

    ''' <summary>
    ''' Displays the People default view
    ''' </summary>
    ''' <returns>ActionResult of default People view</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People")> _
    Function Index() As ActionResult
        ' Renders the Search view with an empty model and never calls GetPeople, so no results are
        ' loaded here, unlike the Search GET action.
        Dim viewmodel As New PeopleSearchViewModel()
        Return View("Search", viewmodel)
    End Function

    ''' <summary>
    ''' Displays the People Search screen
    ''' </summary>
    ''' <returns>ActionResult of Search Results view</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People")> _
    Function Search(Optional errorMessage As String = "") As ActionResult
        Dim viewmodel As PeopleSearchViewModel

        ' The POST overload stores the filter in session, so returning here repeats the last
        ' criteria. With nothing stored, a default model is used. GetPeople is called on the
        ' session instance itself, so the people it loads stay on that stored object.
        If (Session("SearchPeopleFilter") Is Nothing) Then
            viewmodel = New PeopleSearchViewModel()
        Else
            viewmodel = DirectCast(Session("SearchPeopleFilter"), PeopleSearchViewModel)
        End If

        ' The errorMessage parameter lets other actions redirect here with a message in the query
        ' string, as many of them do after a SecurityException or a missing person.
        viewmodel.GetPeople()
        Return View(viewmodel)
    End Function

    ''' <summary>
    ''' Updates and redisplays the People Search screen based on the form submission
    ''' </summary>
    ''' <param name="collection">FormCollection data used to update the PeopleSearchViewModel</param>
    ''' <returns>ActionResult of Search Results view</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People")> _
    <HttpPost()> _
    Function Search(collection As FormCollection) As ActionResult
        Dim viewmodel As PeopleSearchViewModel = Nothing
        If User.Identity.IsAuthenticated Then
            ' Criteria are bound into a separate criteria model first. When that binding fails, a
            ' default model replaces the remembered session filter. A rejected submission
            ' therefore also clears the criteria that later GET searches would reuse.
            Dim searchcriteria As New PersonSearchCriteriaViewModel()
            If Me.TryUpdateModel(Of PersonSearchCriteriaViewModel)(searchcriteria, collection) Then
                viewmodel = New PeopleSearchViewModel(searchcriteria)
                Session("SearchPeopleFilter") = viewmodel
            Else
                viewmodel = New PeopleSearchViewModel()
                Session("SearchPeopleFilter") = viewmodel
            End If

            ' People are loaded for the chosen criteria before the whole search model is bound
            ' from the request a second time. The result of that second binding is not checked.
            viewmodel.GetPeople()

            TryUpdateModel(viewmodel)
        End If

        ' Ajax posts re-render only the SearchResults partial, so the page can refresh the grid in
        ' place. Ordinary posts render the full Search view with the same model.
        If Request.IsAjaxRequest Then
            Return PartialView("SearchResults", viewmodel)
        Else
            Return View(viewmodel)
        End If
    End Function

    ''' <summary>
    ''' Displays an empty views.People.Person form
    ''' </summary>
    ''' <returns>ActionResult of views.People.Person</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Add-People")> _
    <HttpGet()> _
    Function CreatePerson() As ActionResult
        ' The blank form is backed by a new, unsaved Person created through the principal's People
        ' collection. Nothing here calls Save. The Finally block rejects and disposes that person
        ' on every path, even after Return View has been evaluated.
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Dim newPerson As Person = Nothing
            Try
                newPerson = DirectCast(User, ValvivioPrincipal).People.Create()
                Dim viewmodel As New PersonWebViewModel()
                viewmodel.Person = newPerson

                If viewmodel.Person IsNot Nothing Then
                    Dim principal As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)
                    ' Enrolled sites are refreshed on every call. The per-site group and
                    ' optional-field lists are refreshed only when a timestamp is already in the
                    ' session and has passed, and the timestamp is then pushed 20 minutes ahead.
                    ' Example: a stored 10:00 with the clock at 10:05 triggers the refresh and
                    ' stores 10:25. With no timestamp in the session, the per-site refresh does
                    ' not run here.
                    principal.EnrolledSites.Refresh(False)
                    If Session("LastRefreshedSiteInfo") IsNot Nothing AndAlso Session("LastRefreshedSiteInfo") < Now Then
                        Session("LastRefreshedSiteInfo") = Now.AddMinutes(20)
                        For Each site In principal.Sites
                            site.Groups.Refresh(False)
                            site.OptionalFields.Refresh(False)
                        Next
                    End If
                    ' The create view reads the principal's sites and the new person's type ID
                    ' from ViewData.
                    Me.ViewData("Sites") = principal.Sites
                    Me.ViewData("Type") = viewmodel.Type.ID
                    Return View(viewmodel)
                End If
            Catch ex As SecurityException
                ' A SecurityException from creating the person, or from anything after it in this
                ' block, returns the user to the search page with the exception text as
                ' errorMessage.
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Finally
                ' Runs after the return value has been chosen. Whatever path was taken, the
                ' throwaway person's changes are rejected and the object is disposed.
                If newPerson IsNot Nothing Then
                    newPerson.RejectChanges()
                    newPerson.Dispose()
                End If
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Processes the posted data from CreatePerson
    ''' </summary>
    ''' <param name="collection">FormCollection of posted data</param>
    ''' <returns>RedirectToAction result or View of the PersonWebViewModel</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Add-People")> _
    <HttpPost()> _
    Function CreatePerson(collection As FormCollection) As ActionResult
        If Me.User.Identity.IsAuthenticated Then
            Dim newPerson As Person = Nothing
            Try
                ' Each post builds its own fresh Person and binds the form values onto it. Nothing
                ' from the person created by the GET request is reused.
                Dim viewmodel As New PersonWebViewModel()
                newPerson = DirectCast(User, ValvivioPrincipal).People.Create()
                viewmodel.Person = newPerson

                If viewmodel.Person IsNot Nothing Then
                    ' The Boolean result of TryUpdateModel is not used directly. Binding and
                    ' validation failures are picked up through ModelState.IsValid below.
                    Me.TryUpdateModel(Of PersonWebViewModel)(viewmodel, collection)
                    ' Uploaded files are added to the new person's Photos collection before the
                    ' save, so they belong to the same Person object when Save runs. Copies are
                    ' also written to ~/TempImages.
                    RetrieveUploadedImages(viewmodel)

                    ' A post with RefreshOnly set is re-rendered without saving, the same as a
                    ' post with binding or validation errors. This lets the form be redrawn, for
                    ' example after an upload, without creating the record.
                    If Me.ModelState.IsValid AndAlso Not viewmodel.RefreshOnly Then
                        Try
                            viewmodel.Person.Save()
                            viewmodel.CleanUp()

                            ViewData("Type") = viewmodel.Type.ID
                            ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                            ' On success the browser is redirected to Details with the saved
                            ' person's ID, so refreshing the resulting page does not post the form
                            ' again.
                            Return RedirectToAction("Details", New With {.ID = viewmodel.Person.ID})
                        Catch ex As ValvivioValidationException
                            ' Each property error from the library becomes a model-level error.
                            ' Only the first one is logged, or a fixed text when the list is
                            ' empty.
                            For Each err As ValvivioValidationError In ex.InvalidPropertyErrors
                                Me.ModelState.AddModelError("", err.ErrorMessage)
                            Next
                            ViewData("Type") = viewmodel.Type.ID
                            ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                            viewmodel.Person.RejectChanges()
                            ' A handler placed after Catch ex As Exception would never run, so the
                            ' general handler must stay last in this Try.
                            ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", If(ex.InvalidPropertyErrors IsNot Nothing AndAlso ex.InvalidPropertyErrors.Count > 0, ex.InvalidPropertyErrors(0).ToString(), "unknown property errors")))
                            Return View(viewmodel)
                        Catch ex As ValidationException
                            ' A DataAnnotations validation failure shows the ProblemSaving
                            ' resource text followed by the exception's own message, and the same
                            ' message is logged.
                            ModelState.AddModelError("", String.Format("{0} {1}", RetrieveResource("ProblemSaving"), ex.Message))
                            ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", ex.Message))
                            ViewData("Type") = viewmodel.Type.ID
                            ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                            viewmodel.Person.RejectChanges()
                            Return View(viewmodel)
                        Catch ex As Exception
                            ' Any other failure is logged with its full text, including the stack
                            ' trace. The user sees only the generic ProblemSaving text, and the
                            ' form is re-rendered with the posted values.
                            ErrorManagement.LogError(ex.ToString)
                            ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                            ViewData("Type") = viewmodel.Type.ID
                            ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                            viewmodel.Person.RejectChanges()
                            Return View(viewmodel)
                        End Try
                    Else
                        ' An invalid or refresh-only post keeps the bound values in the view
                        ' model, rolls back the person and re-renders the create form with the
                        ' sites and type it needs.
                        ViewData("Type") = viewmodel.Type.ID
                        ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                        viewmodel.Person.RejectChanges()
                        Return View(viewmodel)
                    End If
                End If

            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Finally
                ' Only a person still flagged IsNew is rolled back and disposed. Once IsNew is
                ' false, nothing here undoes it.
                If newPerson IsNot Nothing AndAlso newPerson.IsNew Then
                    newPerson.RejectChanges()
                    newPerson.Dispose()
                End If
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Deletes the requested views.People.Person item
    ''' </summary>
    ''' <param name="id">System.Guid of the views.People.Person to delete</param>
    ''' <returns>ActionResult of redirect to views.People.People.Search</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Delete-People")> _
    <HttpPost()> _
    <ValidateAntiForgeryToken()> _
    Function DeletePerson(id As System.Guid) As ActionResult
        ' Deletion needs the principal to be a ValvivioPrincipal as well as authenticated. The
        ' person is looked up through that principal's People collection, so an ID outside it
        ' resolves to Nothing.
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then
            Try
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(id)
                If p IsNot Nothing Then
                    'Throw personal security here
                    If (User.IsInRole("ViewVisitorsOnly") Or User.IsInRole("EditVisitorsOnly")) And (p.Type.IsVisitor = False) Then
                        Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("NoFeaturePermission")})
                    End If

                    Try
                        ' A successful delete returns to the search page with no message. Any
                        ' exception from Delete is logged, and the search page receives
                        ' ProblemSaving as errorMessage.
                        DirectCast(User, ValvivioPrincipal).People.Delete(p)
                        Return RedirectToAction("Search")
                    Catch ex As Exception
                        ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                        ErrorManagement.LogError(ex.ToString)
                        ' This path redirects to Search on the current controller, the same target
                        ' as the explicit "People" redirects.
                        Return RedirectToAction("Search", New With {.errorMessage = RetrieveResource("ProblemSaving")})
                    End Try

                Else
                    ' An ID that no longer resolves returns to the search page without any error
                    ' text.
                    ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                    Return RedirectToAction("Search")
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Displays the views.People.Person Details for viewing or editing
    ''' </summary>
    ''' <param name="id">The System.Guid of the views.People.Person to display</param>
    ''' <returns>ActionResult of views.People.Person Details view</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People")> _
    <HttpGet()> _
    Function Details(id As Guid?, Optional errorMessage As String = "", Optional selectedTab As String = "") As ActionResult
        ' A request without an id never reaches the lookup. It is sent to search with
        ' PleaseSelectAPerson.
        If Not id.HasValue Then
            Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PleaseSelectAPerson")})
        End If

        If Me.User.Identity.IsAuthenticated Then
            Dim viewmodel As New PersonWebViewModel()
            Try
                ' Person is read only after ID is assigned. A Nothing Person at that point is
                ' reported as PersonNoLongerExists.
                viewmodel.ID = id.Value

                ' selectedTab lets the credential and visit actions reopen this page on a given
                ' tab. They pass values such as "credential-tab" and "#visit-tab".
                If Not String.IsNullOrEmpty(selectedTab) Then
                    viewmodel.SelectedTab = selectedTab
                End If

                If viewmodel.Person IsNot Nothing Then
                    'Throw personal security here
                    If (User.IsInRole("ViewVisitorsOnly") And (viewmodel.Person.Type.IsVisitor = False)) Then
                        Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("NoFeaturePermission")})
                    End If

                    Dim p As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)

                    ' Uses the same 20-minute session throttle as CreatePerson. Here the
                    ' principal's RefreshOptionalFields replaces the per-site optional-field
                    ' refresh, and enrolled sites are not refreshed.
                    If Session("LastRefreshedSiteInfo") IsNot Nothing AndAlso Session("LastRefreshedSiteInfo") < Now Then
                        Session("LastRefreshedSiteInfo") = Now.AddMinutes(20)
                        p.RefreshOptionalFields()
                        For Each site In p.Sites
                            site.Groups.Refresh(False)
                        Next
                    End If

                    ' The view receives the loaded person's type ID through ViewData.
                    ViewData("Type") = viewmodel.Type.ID

                    Return View(viewmodel)
                Else
                    Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                End If

            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Saves edits posted from the Details page. The person is reloaded by ID and the visitor-only
    ''' roles are checked. Form values and uploaded photos are then bound, and Save runs only when
    ''' the model is valid and the post is not refresh-only. Every path that renders the page
    ''' afterwards rejects the person's pending changes.
    ''' </summary>
    <ValvivioAuthorize(Roles:="View-People")> _
    <ValvivioAuthorize(Roles:="Edit-People, Edit-OptionalFieldValues")> _
    <HttpPost()> _
    Function Details(id As System.Guid, collection As FormCollection) As ActionResult
        If Me.User.Identity.IsAuthenticated Then
            Dim viewmodel As New PersonWebViewModel()
            Try
                ' A Nothing Person after assigning the ID leads to the PersonNoLongerExists
                ' redirect at the end of this method.
                viewmodel.ID = id

                If viewmodel.Person IsNot Nothing Then
                    'Throw personal security here
                    If Not (User.IsInRole("ViewVisitorsOnly") And (viewmodel.Person.Type.IsVisitor = False)) AndAlso Not (User.IsInRole("EditVisitorsOnly") And (viewmodel.Person.Type.IsVisitor = False)) Then
                        Me.TryUpdateModel(Of PersonWebViewModel)(viewmodel, collection)

                        ' Upload problems such as size, MIME type or unreadable content come back
                        ' as one string, with a line per failed file. That string is added as a
                        ' single model-level error, which also makes ModelState invalid and
                        ' prevents the save.
                        Dim imageError As String = RetrieveUploadedImages(viewmodel)
                        If Not String.IsNullOrEmpty(imageError) Then
                            ModelState.AddModelError("", imageError)
                        End If

                        If Me.ModelState.IsValid AndAlso Not viewmodel.RefreshOnly AndAlso Not (User.IsInRole("EditVisitorsOnly") And (viewmodel.Type.IsVisitor = False)) Then
                            Try
                                'which tab are we on?
                                viewmodel.Person.Save()
                                ' After a successful save, CleanUp runs and the saved Person is
                                ' assigned back to the view model. SelectedTab is captured before
                                ' that assignment and restored afterwards, so the page reopens on
                                ' the tab the user was on.
                                viewmodel.CleanUp()
                                Dim selectedTab As String = viewmodel.SelectedTab
                                viewmodel.Person = viewmodel.Person
                                viewmodel.SelectedTab = selectedTab

                            Catch ex As ValvivioValidationException
                                ' Errors are reported the same way as in CreatePerson. Instead of
                                ' returning early, execution falls through to the shared re-render
                                ' below, so a failed save still shows the posted values.
                                For Each err As ValvivioValidationError In ex.InvalidPropertyErrors
                                    Me.ModelState.AddModelError("", err.ErrorMessage)
                                Next
                                ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", If(ex.InvalidPropertyErrors IsNot Nothing AndAlso ex.InvalidPropertyErrors.Count > 0, ex.InvalidPropertyErrors(0).ToString(), "unknown property errors")))

                            Catch ex As ValidationException
                                ModelState.AddModelError("", String.Format("{0} {1}", RetrieveResource("ProblemSaving"), ex.Message))
                                ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", ex.Message))

                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                ModelState.AddModelError("", RetrieveResource("ProblemSaving"))

                            End Try
                        End If

                        ' Every outcome of the permitted branch ends here, whether saved, failed
                        ' or refresh-only. The type and sites are set for the view, pending
                        ' changes are rejected, and the Details view is rendered with the posted
                        ' model.
                        ViewData("Type") = viewmodel.Type.ID
                        ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                        viewmodel.Person.RejectChanges()
                        Return View("Details", viewmodel)
                    ElseIf (User.IsInRole("EditVisitorsOnly") And (viewmodel.Person.Type.IsVisitor = False)) Then
                        Return RedirectToAction("Details", "People", New With {.id = id, .errorMessage = RetrieveResource("NoFeaturePermission")})
                    Else
                        Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("NoFeaturePermission")})
                    End If
                Else
                    ' The person did not resolve, so the user is sent to search with
                    ' PersonNoLongerExists.
                    ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                    Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

#Region " Various Image-fetching functions"

    ''' <summary>
    ''' Loads the placeholder from ~/Images/DefaultImage.jpg and re-encodes it as JPEG at its own
    ''' size. The bytes are kept in the instance field, so the file is read at most once per
    ''' controller instance.
    ''' </summary>
    Private ReadOnly Property FullSizeImageContent() As Byte()
        Get
            If _fullSizeImageContent Is Nothing Then
                ' Server.MapPath turns the app-relative path into a physical file path for
                ' Image.FromFile.
                Using img As Image = Image.FromFile(Server.MapPath("~/Images/DefaultImage.jpg"))
                    Using ms As New MemoryStream
                        img.Save(ms, ImageFormat.Jpeg)
                        _fullSizeImageContent = ms.ToArray()
                    End Using
                End Using
            End If
            Return _fullSizeImageContent
        End Get
    End Property

    ''' <summary>
    ''' Draws the whole placeholder into a new 240x320 bitmap. The picture is scaled into the
    ''' rectangle, so its aspect ratio is not kept. The JPEG bytes go into a Shared field, so the
    ''' resize happens once and later requests reuse the result.
    ''' </summary>
    Private ReadOnly Property DefaultImageContent() As Byte()
        Get
            If _defaultImageContent Is Nothing Then
                Using img As Image = Image.FromFile(Server.MapPath("~/Images/DefaultImage.jpg"))
                    Using imgout As New Bitmap(_defaultWidth, _defaultHeight)
                        Using g As Graphics = Graphics.FromImage(imgout)
                            Using ms As New MemoryStream
                                ' Antialiasing, high-quality bicubic interpolation and
                                ' high-quality pixel offset give a smoother downscale. getImage
                                ' uses the same settings for real photos.
                                g.SmoothingMode = SmoothingMode.AntiAlias
                                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                                g.DrawImage(img, New Rectangle(0, 0, _defaultWidth, _defaultHeight))
                                imgout.Save(ms, ImageFormat.Jpeg)
                                _defaultImageContent = ms.ToArray()
                            End Using
                        End Using
                    End Using
                End Using
            End If
            Return _defaultImageContent
        End Get
    End Property

    ''' <summary>
    ''' Works the same way as DefaultImageContent but at 50x67, and is cached in its own Shared
    ''' field.
    ''' </summary>
    Private ReadOnly Property SmallImageContent() As Byte()
        Get
            If _smallDefaultImageContent Is Nothing Then
                Using img As Image = Image.FromFile(Server.MapPath("~/Images/DefaultImage.jpg"))
                    Using imgout As New Bitmap(_smallWidth, _smallHeight)
                        Using g As Graphics = Graphics.FromImage(imgout)
                            Using ms As New MemoryStream
                                g.SmoothingMode = SmoothingMode.AntiAlias
                                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                                g.DrawImage(img, New Rectangle(0, 0, _smallWidth, _smallHeight))
                                imgout.Save(ms, ImageFormat.Jpeg)
                                _smallDefaultImageContent = ms.ToArray()
                            End Using
                        End Using
                    End Using
                End Using
            End If
            Return _smallDefaultImageContent
        End Get
    End Property

    ''' <summary>
    ''' Returns the default fullsize image for the given person
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person to find the default image for</param>
    ''' <returns>ActionResult of fullsize person thumbnail image</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function FullSizePersonDefaultThumbnail(personID As System.Guid) As ActionResult
        ' Serves the person's default photo at its original size. If reading or converting the
        ' photo fails, the error is logged and the full-size placeholder is sent instead.
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then
            Try
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
                Dim bytes As Byte() = Nothing
                Try
                    If p Is Nothing = False AndAlso p.DefaultPhoto Is Nothing = False Then
                        ' The ValvivioImage overload of getImage sets ext from the stored photo's
                        ' extension, so the encoding and the Content-Type follow the stored
                        ' format.
                        bytes = getImage(p.DefaultPhoto, ext, ImageSize.Full)
                    End If
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                End Try

                ' Passing Nothing to getImage returns the placeholder for the requested size and
                ' resets ext to JPEG. This one fallback covers a missing person, a missing default
                ' photo and a failed conversion.
                If bytes Is Nothing Then
                    bytes = getImage(bytes, ext, ImageSize.Full)
                End If

                ' ImageFormat.ToString gives names such as Jpeg or Png for the built-in formats,
                ' so the header becomes, for example, image/Jpeg.
                If bytes Is Nothing = False Then
                    ' use the extension of the original image for the Content-Type header
                    Dim extName As String = ext.ToString()

                    ' return the file
                    Return File(bytes, String.Format("image/{0}", extName))
                End If

            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function


    ''' <summary>
    ''' Returns the requested fullsize image for the given person
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person to find the default image for</param>
    ''' <returns>ActionResult of fullsize person thumbnail image</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function FullSizePersonThumbnail(personID As System.Guid, imageID As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then
            Try
                ' The photo is chosen from the person's Photos by imageID. An ID that does not
                ' belong to this person finds no photo and leads to the fallback below.
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
                Dim bytes As Byte() = Nothing
                Try
                    If p Is Nothing = False Then
                        Dim kImage As ValvivioImage = p.Photos.FirstOrDefault(Function(x As ValvivioImage) (x.ID = imageID))
                        If kImage Is Nothing = False Then
                            bytes = getImage(kImage, ext, ImageSize.Full)
                        End If
                    End If
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                End Try

                If bytes Is Nothing Then
                    ' When no photo was found, the 240x320 placeholder is served, not the
                    ' full-size one that FullSizePersonDefaultThumbnail uses.
                    bytes = getImage(bytes, ext, ImageSize.Normal)
                End If

                If bytes Is Nothing = False Then
                    ' use the extension of the original image for the Content-Type header
                    Dim extName As String = ext.ToString()

                    ' return the file
                    Return File(bytes, String.Format("image/{0}", extName))
                End If

            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Returns the requested person's default thumbnail image
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person to find the default image for</param>
    ''' <returns>ActionResult of person thumbnail image</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function PersonDefaultThumbnail(personID As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then
            ' Here the Try covers only reading and resizing the photo. The person lookup comes
            ' before it.
            Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
            Dim bytes As Byte() = Nothing
            Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
            Try
                If p Is Nothing = False AndAlso p.DefaultPhoto Is Nothing = False Then
                    ' The default photo is fitted within 240x320 and re-encoded in the format of
                    ' its stored extension.
                    bytes = getImage(p.DefaultPhoto, ext, ImageSize.Normal)
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
            End Try

            If bytes Is Nothing Then
                bytes = getImage(bytes, ext, ImageSize.Normal)
            End If

            If bytes Is Nothing = False Then
                ' use the extension of the original image for the Content-Type header
                Dim extName As String = ext.ToString()

                ' return the file
                Return File(bytes, String.Format("image/{0}", extName))
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Returns the requested person's thumbnail image
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person to find the default image for</param>
    ''' <returns>ActionResult of person thumbnail image</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function PersonThumbnail(personID As System.Guid, imageID As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then
            ' ext starts as JPEG, and the call below does not change it.
            Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
            Dim bytes As Byte() = Nothing
            Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
            Try
                If p Is Nothing = False Then
                    Dim kImage As ValvivioImage = p.Photos.FirstOrDefault(Function(x As ValvivioImage) (x.ID = imageID))

                    ' This passes the raw bytes rather than the ValvivioImage. The format is
                    ' therefore not read from the stored extension, and the thumbnail is
                    ' re-encoded as JPEG whatever the original format.
                    If kImage Is Nothing = False Then bytes = getImage(kImage.Image, ext, ImageSize.Normal)
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
            End Try

            If bytes Is Nothing Then
                bytes = getImage(bytes, ext, ImageSize.Normal)
            End If

            If bytes Is Nothing = False Then
                ' use the extension of the original image for the Content-Type header
                Dim extName As String = ext.ToString()

                ' return the file
                Return File(bytes, String.Format("image/{0}", extName))
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Serves the person's default photo fitted within 50x67 in its stored format. If the person or
    ''' default photo is missing, or reading it fails, the small placeholder is served.
    ''' </summary>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function SmallPersonDefaultThumbnail(personID As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then

            Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
            Dim bytes As Byte() = Nothing

            Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
            Try
                If p Is Nothing = False AndAlso p.DefaultPhoto Is Nothing = False Then
                    bytes = getImage(p.DefaultPhoto, ext, ImageSize.Small)
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
            End Try

            If bytes Is Nothing Then
                bytes = getImage(bytes, ext, ImageSize.Small)
            End If

            If bytes Is Nothing = False Then
                ' use the extension of the original image for the Content-Type header
                Dim extName As String = ext.ToString()

                ' return the file
                Return File(bytes, String.Format("image/{0}", extName))
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Serves one named photo of the person, fitted within 50x67 and re-encoded as JPEG because raw
    ''' bytes are passed. If the person or photo is not found, the small placeholder is served.
    ''' </summary>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function SmallPersonThumbnail(personID As System.Guid, imageID As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then

            Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
            ' bytes starts as the small placeholder, so a missing person or photo serves it
            ' without another getImage call.
            Dim bytes As Byte() = SmallImageContent

            Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
            Try
                If p Is Nothing = False Then
                    Dim kImage As ValvivioImage = p.Photos.FirstOrDefault(Function(x As ValvivioImage) (x.ID = imageID))
                    If kImage Is Nothing = False Then
                        bytes = getImage(kImage.Image, ext, ImageSize.Small)
                    End If
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
            End Try

            If bytes Is Nothing Then
                bytes = getImage(bytes, ext, ImageSize.Small)
            End If
            If bytes Is Nothing = False Then
                ' use the extension of the original image for the Content-Type header
                Dim extName As String = ext.ToString()

                ' return the file
                Return File(bytes, String.Format("image/{0}", extName))
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Serves an upload that is still in ~/TempImages under a name made by GeneratePhotoFileName.
    ''' The file keeps its original size and is re-encoded in the format its extension implies. A
    ''' name that does not match, or a file that fails to load, gets the full-size placeholder.
    ''' </summary>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function FullSizePersonNewThumbnail(imageID As String) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then

            Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
            ' The pattern mirrors GeneratePhotoFileName's
            ' "{counter}_{principalID}_{personID}.{ext}" shape, with a one-digit counter, the GUID
            ' pattern from Utils twice, and a three- or four-letter extension. Only names of this
            ' shape are combined with the ~/TempImages folder. For any other imageID, fullPath
            ' stays empty and no file is opened.
            Dim pattern As String = "^[0-9]_" + Utils.GUIDRegex + "_" + Utils.GUIDRegex + "\.[a-zA-Z]{3,4}$"
            Dim rgx As New Regex(pattern)
            Dim m As Match = rgx.Match(imageID)
            Dim fullPath As String = String.Empty
            If m.Success Then
                fullPath = Path.Combine(Server.MapPath("~/TempImages"), imageID)
                ' GetImageFormat returns Nothing for an unlisted extension, and the JPEG default
                ' is restored.
                ext = GetImageFormat(fullPath)
                If ext Is Nothing Then ext = Drawing.Imaging.ImageFormat.Jpeg
            End If
            Dim bytes As Byte() = FullSizeImageContent
            Try
                If String.IsNullOrEmpty(fullPath) = False Then
                    ' Loading the file and saving it through GDI+ converts it to ext's format. A
                    ' failure to load is logged, and bytes keeps the placeholder assigned above.
                    Using img = System.Drawing.Image.FromFile(fullPath)
                        Using ms = New MemoryStream()
                            img.Save(ms, ext)
                            bytes = ms.ToArray()
                        End Using
                    End Using
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Catch ex As Exception
                ' The full exception text is logged here. The two methods below log only the
                ' message.
                ErrorManagement.LogError(ex.ToString)
            End Try

            If bytes Is Nothing Then
                bytes = getImage(bytes, ext, ImageSize.Full)
            End If

            If bytes Is Nothing = False Then
                ' use the extension of the original image for the Content-Type header
                Dim extName As String = ext.ToString()

                ' return the file
                Return File(bytes, String.Format("image/{0}", extName))
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Serves the small version of a temporary upload. The file is first re-encoded, then passed
    ''' through getImage to fit within 50x67.
    ''' </summary>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function NewSmallPersonThumbnail(imageID As String) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then

            Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
            Dim pattern As String = "^[0-9]_" + Utils.GUIDRegex + "_" + Utils.GUIDRegex + "\.[a-zA-Z]{3,4}$"
            Dim rgx As New Regex(pattern)
            Dim m As Match = rgx.Match(imageID)
            Dim fullPath As String = String.Empty
            If m.Success Then
                fullPath = Path.Combine(Server.MapPath("~/TempImages"), imageID)
                ext = GetImageFormat(fullPath)
                If ext Is Nothing Then ext = Drawing.Imaging.ImageFormat.Jpeg
            End If
            ' With no matching file name, the small placeholder itself goes through getImage. It
            ' already fits within 50x67, so it is only redrawn and re-encoded as JPEG.
            Dim bytes As Byte() = SmallImageContent

            Try
                If String.IsNullOrEmpty(fullPath) = False Then
                    Using img = System.Drawing.Image.FromFile(fullPath)
                        Using ms = New MemoryStream()
                            img.Save(ms, ext)
                            bytes = ms.ToArray()
                        End Using
                    End Using
                End If

                ' Resizes whatever bytes are current, either the re-encoded upload or the
                ' placeholder, keeping ext as the output format.
                bytes = getImage(bytes, ext, ImageSize.Small)
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Catch ex As Exception
                ' Only the exception message is logged here, not the stack trace.
                ErrorManagement.LogError(ex.Message)
            End Try

            If bytes Is Nothing Then
                bytes = getImage(bytes, ext, ImageSize.Small)
            End If

            If bytes Is Nothing = False Then
                ' use the extension of the original image for the Content-Type header
                Dim extName As String = ext.ToString()

                ' return the file
                Return File(bytes, String.Format("image/{0}", extName))
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function


    ''' <summary>
    ''' Serves the normal-size version of a temporary upload, fitted within 240x320.
    ''' </summary>
    <ValvivioAuthorize(Roles:="View-People, Add-People")> _
    Function NewDefaultPersonThumbnail(imageID As String) As ActionResult
        If Me.User.Identity.IsAuthenticated AndAlso TypeOf User Is ValvivioPrincipal Then

            Dim ext As System.Drawing.Imaging.ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
            Dim pattern As String = "^[0-9]_" + Utils.GUIDRegex + "_" + Utils.GUIDRegex + "\.[a-zA-Z]{3,4}$"
            Dim rgx As New Regex(pattern)
            Dim m As Match = rgx.Match(imageID)
            Dim fullPath As String = String.Empty
            If m.Success Then
                fullPath = Path.Combine(Server.MapPath("~/TempImages"), imageID)
                ext = GetImageFormat(fullPath)
                If ext Is Nothing Then ext = Drawing.Imaging.ImageFormat.Jpeg
            End If
            ' bytes starts as Nothing, so with no matching file getImage returns the 240x320
            ' placeholder and sets ext to JPEG.
            Dim bytes As Byte() = Nothing

            Try
                If String.IsNullOrEmpty(fullPath) = False Then
                    Using img = System.Drawing.Image.FromFile(fullPath)
                        Using ms = New MemoryStream()
                            img.Save(ms, ext)
                            bytes = ms.ToArray()
                        End Using
                    End Using
                End If

                ' An uploaded file smaller than 240x320 is redrawn at its own size rather than
                ' enlarged.
                bytes = getImage(bytes, ext, ImageSize.Normal)
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            Catch ex As Exception
                ErrorManagement.LogError(ex.Message)
            End Try

            If bytes Is Nothing Then
                bytes = getImage(bytes, ext, ImageSize.Normal)
            End If

            If bytes Is Nothing = False Then
                ' use the extension of the original image for the Content-Type header
                Dim extName As String = ext.ToString()

                ' return the file
                Return File(bytes, String.Format("image/{0}", extName))
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

#End Region

#Region " Various Image-saving functions"

    ''' <summary>
    ''' Displays the photo management view for the given views.People.Person
    ''' </summary>
    ''' <param name="id">System.Guid of the views.People.Person whose photos are managed</param>
    ''' <returns>ActionResult of the photo management view</returns>
    ''' <remarks></remarks>
    <HttpGet()> _
    Function ManagePersonPhotos(id As System.Guid) As ActionResult
        ' Renders the photo management page. MultiImages is set in ViewData before the person is
        ' loaded. A person that does not resolve ends in the PersonNoLongerExists redirect.
        ViewData("MultiImages") = True
        Dim viewmodel As New PersonWebViewModel()
        Try
            viewmodel.ID = id
            If viewmodel.Person IsNot Nothing Then
                Return View(viewmodel)
            End If
        Catch ex As SecurityException
            Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
        End Try
        Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
    End Function

    ''' <summary>
    ''' Processes the posted photos for the given views.People.Person and saves them
    ''' </summary>
    ''' <param name="id">System.Guid of the views.People.Person whose photos are managed</param>
    ''' <param name="collection">FormCollection of posted data</param>
    ''' <returns>ActionResult of the photo management view</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Edit-People, Add-People")> _
    <HttpPost()> _
    Function ManagePersonPhotos(id As System.Guid, collection As FormCollection) As ActionResult
        ' Follows the Details POST flow without the visitor-role checks. Form values and uploads
        ' are bound, Save runs when the model is valid and the post is not refresh-only, and then
        ' changes are always rejected and the page re-rendered.
        Dim viewmodel As New PersonWebViewModel()
        Try
            ViewData("MultiImages") = True
            viewmodel.ID = id
            If viewmodel.Person IsNot Nothing Then
                Me.TryUpdateModel(Of PersonWebViewModel)(viewmodel, collection)

                ' Upload problems are turned into a model-level error, which also blocks the save
                ' below.
                Dim imageError As String = RetrieveUploadedImages(viewmodel)
                If Not String.IsNullOrEmpty(imageError) Then
                    ModelState.AddModelError("", imageError)
                End If

                If Me.ModelState.IsValid AndAlso Not viewmodel.RefreshOnly Then
                    Try
                        viewmodel.Person.Save()
                        viewmodel.CleanUp()
                        Dim selectedTab As String = viewmodel.SelectedTab
                        viewmodel.Person = viewmodel.Person
                        viewmodel.SelectedTab = selectedTab

                    Catch ex As ValvivioValidationException
                        For Each err As ValvivioValidationError In ex.InvalidPropertyErrors
                            Me.ModelState.AddModelError("", err.ErrorMessage)
                        Next
                        ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", If(ex.InvalidPropertyErrors IsNot Nothing AndAlso ex.InvalidPropertyErrors.Count > 0, ex.InvalidPropertyErrors(0).ToString(), "unknown property errors")))

                    Catch ex As ValidationException
                        ModelState.AddModelError("", String.Format("{0} {1}", RetrieveResource("ProblemSaving"), ex.Message))
                        ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", ex.Message))

                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        ModelState.AddModelError("", RetrieveResource("ProblemSaving"))

                    End Try
                End If

                ' Pending changes are rejected on every rendered path, including after a
                ' successful save.
                viewmodel.Person.RejectChanges()
                Return View(viewmodel)
            End If
        Catch ex As SecurityException
            Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
        End Try
        Return View(viewmodel)
    End Function

#End Region

#Region " Photo Upload functions "

    ''' <summary>
    ''' Returns the System.Drawing.Imaging.ImageFormat of the file at the given path
    ''' </summary>
    ''' <param name="path">String representing existing location</param>
    ''' <returns>System.Drawing.Imaging.ImageFormat of the file</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetImageFormat(path As String) As ImageFormat
        'only works for GIF, PNG, JPG, BMP
        Dim imgext As System.Drawing.Imaging.ImageFormat

        ' Matches on the end of the path, case-insensitively and without requiring a dot, so both
        ' "a.JPG" and "a.jpg" give Jpeg. HDP, ICO, JPE, JXR and WDP endings also map to Jpeg, so
        ' such files are re-encoded as JPEG. "tiff" does not end in "tif", so it reaches its own
        ' test, and both give Tiff. An unlisted ending returns Nothing, which the callers in this
        ' controller replace with Jpeg.
        If path.ToLower.EndsWith("bmp") Then
            imgext = Drawing.Imaging.ImageFormat.Bmp
        ElseIf path.ToLower.EndsWith("gif") Then
            imgext = Drawing.Imaging.ImageFormat.Gif
        ElseIf path.ToLower.EndsWith("hdp") Then 'JpegXR
            imgext = Drawing.Imaging.ImageFormat.Jpeg
        ElseIf path.ToLower.EndsWith("ico") Then
            imgext = Drawing.Imaging.ImageFormat.Jpeg
        ElseIf path.ToLower.EndsWith("jpe") Then
            imgext = Drawing.Imaging.ImageFormat.Jpeg
        ElseIf path.ToLower.EndsWith("jpeg") Then
            imgext = Drawing.Imaging.ImageFormat.Jpeg
        ElseIf path.ToLower.EndsWith("jpg") Then
            imgext = Drawing.Imaging.ImageFormat.Jpeg
        ElseIf path.ToLower.EndsWith("jxr") Then
            imgext = Drawing.Imaging.ImageFormat.Jpeg
        ElseIf path.ToLower.EndsWith("png") Then
            imgext = Drawing.Imaging.ImageFormat.Png
        ElseIf path.ToLower.EndsWith("tif") Then
            imgext = Drawing.Imaging.ImageFormat.Tiff
        ElseIf path.ToLower.EndsWith("tiff") Then
            imgext = Drawing.Imaging.ImageFormat.Tiff
        ElseIf path.ToLower.EndsWith("wdp") Then 'JpegXR
            imgext = Drawing.Imaging.ImageFormat.Jpeg
        Else
            'something's not right here...
            Return Nothing
        End If
        Return imgext
    End Function

    ''' <summary>
    ''' Returns the Valvivio.Enums.ImageExtension of the file at the given path
    ''' </summary>
    ''' <param name="path">String representing existing location</param>
    ''' <returns>Valvivio.Enums.ImageExtension of the file</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetValvivioImageExtension(path As String) As Valvivio.Enums.ImageExtension

        ' RetrieveUploadedImages calls this with the upload's MIME type rather than its file name.
        ' For example, "image/png" gives PNG and "image/jpeg" gives JPEG.
        If path.ToLower.EndsWith("bmp") Then
            Return Valvivio.Enums.ImageExtension.BMP
        ElseIf path.ToLower.EndsWith("gif") Then
            Return Valvivio.Enums.ImageExtension.GIF
        ElseIf path.ToLower.EndsWith("hdp") Then
            Return Valvivio.Enums.ImageExtension.HDP
        ElseIf path.ToLower.EndsWith("ico") Then
            Return Valvivio.Enums.ImageExtension.ICO
        ElseIf path.ToLower.EndsWith("jpe") Then
            Return Valvivio.Enums.ImageExtension.JPE
        ElseIf path.ToLower.EndsWith("jpeg") Then
            Return Valvivio.Enums.ImageExtension.JPEG
        ElseIf path.ToLower.EndsWith("jpg") Then
            Return Valvivio.Enums.ImageExtension.JPG
        ElseIf path.ToLower.EndsWith("jxr") Then
            Return Valvivio.Enums.ImageExtension.JxR
        ElseIf path.ToLower.EndsWith("png") Then
            Return Valvivio.Enums.ImageExtension.PNG
        ElseIf path.ToLower.EndsWith("tif") Then
            Return Valvivio.Enums.ImageExtension.TIF
        ElseIf path.ToLower.EndsWith("tiff") Then
            Return Valvivio.Enums.ImageExtension.TIFF
        ElseIf path.ToLower.EndsWith("wdp") Then
            Return Valvivio.Enums.ImageExtension.WDP
        Else
            ' Any other ending throws a ValidationException carrying the InvalidImageContent text.
            ' The upload loop catches it and reports it against that file's name.
            Throw New ValidationException(RetrieveResource("InvalidImageContent"))
        End If

    End Function

    Private Function getImage(kImage As ValvivioImage, ByRef imageExt As ImageFormat, size As ImageSize) As Byte()
        Try
            ' Resolves the GDI+ format from the stored photo's extension. imageExt is ByRef, so
            ' the caller's variable ends up holding the format used both for encoding and for the
            ' Content-Type header.
            imageExt = ValvivioImage.GetImageFormat(kImage.Extension)
        Catch ex As Exception
            'this basically doesn't happen...
            imageExt = Drawing.Imaging.ImageFormat.Bmp
        End Try

        ' Both an exception and a Nothing result fall back to Bmp.
        If imageExt Is Nothing Then imageExt = Drawing.Imaging.ImageFormat.Bmp

        ' The byte-array overload does the resizing with the format resolved here.
        Return getImage(kImage.Image, imageExt, size)
    End Function

    Private Function getImage(imageContent As Byte(), ByRef imageExt As ImageFormat, size As ImageSize) As Byte()
        Dim height As Integer
        Dim width As Integer
        Dim bytes As Byte()
        ' Picks the bounds and the fallback placeholder for the size: Small is 50x67, Normal is
        ' 240x320, and Full is unbounded (-1). The placeholder is what gets returned when there is
        ' no content to decode.
        If size = ImageSize.Small Then
            height = _smallHeight
            width = _smallWidth
            bytes = SmallImageContent
        ElseIf size = ImageSize.Normal Then
            height = _defaultHeight
            width = _defaultWidth
            bytes = DefaultImageContent
        Else
            ' A bound of -1 fails the positive test below, so a full-size image is never shrunk.
            height = -1
            width = -1
            bytes = FullSizeImageContent
        End If

        'There is a webserver-size security issue here using the built-in System.Drawing libraries which essentially means they are only intended for Intranet Apps... :(
        If imageExt Is Nothing Then imageExt = Drawing.Imaging.ImageFormat.Bmp
        ' Only non-empty content is decoded. Nothing or a zero-length array goes to the Else
        ' branch.
        If imageContent Is Nothing = False AndAlso imageContent.Length > 0 Then
            Using i As New MemoryStream(imageContent)
                Using img As New Bitmap(i)
                    Dim w As Integer = img.Width
                    ' The height comes from PhysicalDimension.Height, a floating-point value that
                    ' is converted to Integer on assignment.
                    Dim h As Integer = img.PhysicalDimension.Height
                    ' Shrinks only for bounded sizes, and only when either side exceeds its bound.
                    ' Each pass cuts both sides by 5 percent of their current values and rounds
                    ' back to Integer, which roughly keeps the aspect ratio, until both fit.
                    ' Example for Normal: 480x640 becomes 456x608, then 433x578, and so on, ending
                    ' near 233x314 after 14 passes.
                    If (height > 0 And width > 0) AndAlso (h > height Or w > width) Then
                        Do Until (h <= height And w <= width)
                            'Lower by 5 percent
                            h = (h - (h * 0.05))
                            w = (w - (w * 0.05))
                        Loop
                    End If
                    ' The photo is redrawn onto a new bitmap of the final size. An image that
                    ' needed no shrinking is still redrawn at its own size and re-encoded.
                    Using imgout As New Bitmap(w, h)
                        Using g As Graphics = Graphics.FromImage(imgout)
                            Using ms As New MemoryStream
                                g.SmoothingMode = SmoothingMode.AntiAlias
                                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                                g.DrawImage(img, New Rectangle(0, 0, w, h))

                                ' Encodes in imageExt, which the caller passed in or the
                                ' ValvivioImage overload resolved, or Bmp when it was Nothing.
                                imgout.Save(ms, imageExt)
                                bytes = ms.ToArray()
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Else
            ' With no content, the placeholder is returned, and the format is set to JPEG to match
            ' how the placeholders were encoded.
            imageExt = Drawing.Imaging.ImageFormat.Jpeg
        End If
        Return bytes
    End Function

    ''' <summary>
    ''' Produces a filename for a file to be generated in the app directory
    ''' </summary>
    ''' <param name="principalID">System.Guid of the User ID</param>
    ''' <param name="personID">System.Guid of the views.People.Person ID</param>
    ''' <param name="serverMappedPath">String path of location to put temp file</param>
    ''' <param name="ext">Valvivio.Enums.ImageExtension representing the file type</param>
    ''' <returns>String to use for a new filename</returns>
    ''' <remarks></remarks>
    Private Shared Function GeneratePhotoFileName(principalID As System.Guid, personID As System.Guid, serverMappedPath As String, ext As ImageExtension) As String
        ' Builds "{n}_{principalID}_{personID}.{EXT}", where EXT is the enum member name such as
        ' JPG, starting with n = 1.
        Dim retVal As Integer = 1
        Dim extension As String = String.Format("{0}", ext.ToString())
        Dim filename As String = String.Format("{0}_{1}_{2}.{3}", retVal.ToString(), principalID.ToString(), personID.ToString(), extension)
        Dim filePath As String = System.IO.Path.Combine(serverMappedPath, filename)

        ' Counts n upward past every name already present in the folder. Example: if the files for
        ' 1 and 2 already exist, the name with 3 is returned.
        Do While System.IO.File.Exists(filePath)
            'Try *again*
            retVal = retVal + 1
            filename = String.Format("{0}_{1}_{2}.{3}", retVal.ToString(), principalID.ToString(), personID.ToString(), extension)
            filePath = System.IO.Path.Combine(serverMappedPath, filename)
        Loop

        ' Returns only the file name. Callers combine it with the folder again, and the temporary
        ' thumbnail actions look it up by this name.
        Return filename
    End Function

    ''' <summary>
    ''' Reads the form and video capture Files from the request and adds it to the current views.People.Person.Photos collection, if the Person already exists. 
    ''' </summary>
    ''' <param name="personvm">PersonWebViewModel to add images to</param>
    ''' <returns>String (if any) of the error.</returns>
    ''' <remarks></remarks>
    Private Function RetrieveUploadedImages(personvm As PersonWebViewModel) As String
        Dim resultSB As New StringBuilder
        ' Goes through every file posted with the request, whatever form field it came from.
        ' Per-file problems are appended as separate lines to one string, and processing continues
        ' with the next file, except after a SecurityException.
        If personvm Is Nothing = False AndAlso personvm.Person Is Nothing = False Then
            Dim imageExt As Valvivio.Enums.ImageExtension
            ' With no files posted, the loop does not run and an empty string is returned, which
            ' callers treat as no error.
            For count As Integer = 0 To Request.Files.Count() - 1
                Dim hasError As Boolean = False
                Dim postedFile As HttpPostedFileBase = Request.Files(count)
                ' An empty file input is skipped without a message, so unused upload fields cause
                ' no error.
                If postedFile.ContentLength = 0 Then
                    hasError = True
                ElseIf postedFile.ContentLength > Integer.Parse(Configuration.ConfigurationManager.AppSettings("MaxPhotoFileSize")) Then
                    hasError = True
                    resultSB.AppendLine(RetrieveResource("InvalidImageSize"))
                End If
                'save the file to the temp directory
                If hasError = False Then
                    ' BMP is only a starting value. The real extension comes from the MIME type,
                    ' and an unsupported type marks the file as failed.
                    imageExt = Valvivio.Enums.ImageExtension.BMP
                    Try
                        ' The catch below reports the failure together with the posted file's
                        ' name.
                        imageExt = GetValvivioImageExtension(postedFile.ContentType)
                    Catch ex As ValidationException
                        hasError = True
                        resultSB.AppendLine(String.Format("{0} ({1})", ex.Message, postedFile.FileName))
                    Catch ex As ArgumentException
                        hasError = True
                        resultSB.AppendLine(String.Format("{0} ({1})", ex.Message, postedFile.FileName))
                    End Try

                    If hasError = False Then
                        'no errors here...proceed with our image 
                        Dim name As String = GeneratePhotoFileName(DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID, personvm.ID, Server.MapPath("~/TempImages"), imageExt)
                        Dim filePath As String = System.IO.Path.Combine(Server.MapPath("~/TempImages"), name)
                        ' A copy is written to ~/TempImages so the temporary thumbnail actions can
                        ' serve it by name before the person has been saved.
                        postedFile.SaveAs(filePath)
                        ' Read in the image file as a stream
                        Dim bytes As Byte() = New Byte(postedFile.ContentLength - 1) {}
                        ' The buffer is sized to ContentLength and filled from the request stream.
                        ' These bytes, not the saved file, are what go into the person's photo.
                        postedFile.InputStream.Read(bytes, 0, postedFile.ContentLength)

                        'Add image to photo list if it exists, or add to bag for adding after new Person record is saved to db.
                        Try
                            ' The bytes become a new photo of type Photo with the resolved
                            ' extension. The generated file name is recorded in AddedPhotoIDs.
                            personvm.Person.Photos.Create(bytes, Valvivio.Enums.ImageType.Photo, imageExt, True)
                            personvm.AddedPhotoIDs.Add(name)
                            ' When this upload makes the Photos count exactly 1, its name becomes
                            ' DefaultPhotoID, so a person's first photo is the default.
                            If personvm.Person.Photos.Count = 1 Then
                                'The first one is the default.
                                personvm.DefaultPhotoID = name
                            End If
                        Catch ex As ArgumentException
                            ' An ArgumentException from Create reports InvalidImageContent for
                            ' that file and deletes its temporary copy.
                            resultSB.AppendLine(String.Format("{0} ({1})", RetrieveResource("InvalidImageContent"), postedFile.FileName))
                            If System.IO.File.Exists(filePath) Then System.IO.File.Delete(filePath)
                        Catch ex As SecurityException
                            ' A SecurityException adds its message and stops the loop, so the
                            ' remaining files are not processed.
                            resultSB.AppendLine(ex.Message)
                            Exit For
                        End Try
                    End If
                End If
            Next
        End If
        Return resultSB.ToString
    End Function


#End Region

    ''' <summary>
    ''' Adds additional Credential objects to the Person for processing
    ''' </summary>
    ''' <param name="personID">System.Guid of views.People.Person being added to</param>
    ''' <returns>ActionResult for referred view of Credential details loading general screen through javascript</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Add-Credentials")> _
    <HttpGet()> _
    Function AddCredential(personID As System.Guid, credentialType As CredentialType, customCardFormatID As System.Guid, Optional credentialNumber As String = Nothing) As ActionResult
        ' Shows the form for a new credential of the given type on an existing person, with an
        ' optional custom card format. AddMobileCredential's POST also redirects here, passing the
        ' number the user entered.
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Try
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                If p Is Nothing = False Then
                    Dim customCF As CardFormat
                    ' Guid.Empty means no custom card format. A non-empty ID that is not in
                    ' ApplicationSettings.CardFormats also leaves customCF as Nothing.
                    If customCardFormatID <> System.Guid.Empty Then
                        customCF = ApplicationSettings.CardFormats.FirstOrDefault(Function(cf) (cf.ID = customCardFormatID))
                    Else
                        customCF = Nothing
                    End If
                    'Throw personal security here
                    If (User.IsInRole("ViewVisitorsOnly") And p.Type.IsVisitor = False) OrElse (User.IsInRole("EditVisitorsOnly") And p.Type.IsVisitor = False) Then
                        p.RejectChanges()
                        Return RedirectToAction("Details", "People", New With {.id = p.ID, .errorMessage = RetrieveResource("NoFeaturePermission")})
                    End If

                    Dim c As Credential = Nothing
                    ' Reuses an existing unsaved credential of the same type whose card format is
                    ' Nothing or equals the requested one, so repeated visits do not stack several
                    ' new credentials. Otherwise a new one is created.
                    c = p.Credentials.FirstOrDefault(Function(cred) (cred.IsNew = True AndAlso (cred.Type = credentialType) AndAlso (cred.CardFormat Is Nothing = True OrElse cred.CardFormat.Equals(customCF) = True)))
                    If c Is Nothing Then c = p.Credentials.Create(credentialType, customCF)

                    ' MobileBLE needs an RSA key in the application settings. Without one, the
                    ' user is sent back to Details before any card number is set.
                    If credentialType = CredentialType.MobileBLE Then
                        If ApplicationSettings.AppSettings.RSAKeyExists = False Then
                            Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("NoMobileBLEConfiguration")})
                        End If
                        Try
                            ' Stored as a batch number is, with the leading "." the credential's form reads past.
                            c.CardNumber = "." & credentialNumber
                        Catch ex As Exception
                            'This simply means that this Credential Number has already been taken by another person.
                            'At this point in adding a credential, we cannot add validation to the CardNumber field, as it is not set in the UI.
                            'To avoid lifting that validation from the DB, we're just error handling here. 
                            ModelState.AddModelError("CardNumber", RetrieveResource("CardNumberInUse"))
                            ' The credential and the person are both rolled back before the
                            ' redirect, so the rejected number is not kept on the cached objects.
                            c.RejectChanges()
                            p.RejectChanges()
                            Return RedirectToAction("Details", "People", New With {.id = p.ID, .errorMessage = RetrieveResource("CardNumberInUse")})
                        End Try
                    End If

                    '(Refresh Sites and then) send to view
                    Dim principal As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)
                    ' Uses the same 20-minute session throttle as CreatePerson, with enrolled
                    ' sites refreshed inside the throttled block.
                    If Session("LastRefreshedSiteInfo") IsNot Nothing AndAlso Session("LastRefreshedSiteInfo") < Now Then
                        Session("LastRefreshedSiteInfo") = Now.AddMinutes(20)
                        principal.EnrolledSites.Refresh(False)
                        For Each s In principal.Sites
                            s.Groups.Refresh(False)
                            s.OptionalFields.Refresh(False)
                        Next
                    End If

                    ' The view model wraps the credential, and InitializeSettingsBySiteList
                    ' prepares its per-site settings before the person's changes are rejected.
                    Dim viewModel As New CredentialWebViewModel(c)
                    viewModel.InitializeSettingsBySiteList()

                    p.RejectChanges() 'Otherwise, it will appear that an extra Credential record has already been saved
                    ViewData("Sites") = principal.Sites
                    Return View(viewModel)
                Else
                    Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Processes the POST from the Credential details partial view and attempts to save the results to the Person. 
    ''' </summary>
    ''' <param name="collection">System.Web.Mvc.FormCollection containing the latest data submitted for the Credential</param>
    ''' <returns>ActionResult: a View( of Credential details if a save error)</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Add-Credentials")> _
    <HttpPost()> _
    Function AddCredential(collection As FormCollection) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Try
                Dim principal As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)
                Dim personID As System.Guid
                ' The person and card format come from the hidden fields Parent.ID and
                ' CardFormatID. A missing or malformed value leaves Guid.Empty.
                System.Guid.TryParse(collection("Parent.ID"), personID)
                Dim p As Person = principal.People.GetPerson(personID)
                If p Is Nothing = False Then
                    Dim cardFormatID As System.Guid
                    System.Guid.TryParse(collection("CardFormatID"), cardFormatID)
                    Dim customCF As CardFormat
                    If cardFormatID <> System.Guid.Empty Then
                        customCF = ApplicationSettings.CardFormats.FirstOrDefault(Function(c As CardFormat) (c.ID = cardFormatID))
                    Else
                        customCF = Nothing
                    End If
                    'Throw personal security here
                    If (User.IsInRole("ViewVisitorsOnly") And p.Type.IsVisitor = False) OrElse (User.IsInRole("EditVisitorsOnly") And p.Type.IsVisitor = False) Then
                        p.RejectChanges()
                        Return RedirectToAction("Details", "People", New With {.id = p.ID, .errorMessage = RetrieveResource("NoFeaturePermission")})
                    Else
                        ' Rejecting and reloading the person drops the unsaved credential from the
                        ' GET request. The post is then bound onto a credential created fresh from
                        ' the posted type and card format.
                        p.RejectChanges()
                        p.Refresh(False)

                        Dim parsedType As CredentialType
                        Dim c As Credential = Nothing
                        ' If Type cannot be parsed, parsedType keeps the enum's default value.
                        System.Enum.TryParse(collection("Type"), parsedType)

                        ' MobileBLE is checked for an RSA key again, since this POST can arrive
                        ' without going through the GET.
                        If parsedType = CredentialType.MobileBLE Then
                            If ApplicationSettings.AppSettings.RSAKeyExists = False Then
                                Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("NoMobileBLEConfiguration")})
                            End If
                        End If

                        ' Only a non-Nothing credential leads to a rendered view or a save.
                        c = p.Credentials.Create(parsedType, customCF)
                        If c IsNot Nothing Then
                            Dim viewModel As New CredentialWebViewModel(c)
                            Me.TryUpdateModel(Of CredentialWebViewModel)(viewModel, collection)
                            viewModel.InitializeSettingsBySiteList()

                            ' The person, which now holds the new credential, is saved only when
                            ' the model is valid and RefreshOnly is not set.
                            If Me.ModelState.IsValid AndAlso Not viewModel.RefreshOnly Then
                                Try
                                    p.Save()
                                    ' GoTo jumps past the not-saved return to the redirect. The
                                    ' line before the label always returns, so the label can be
                                    ' reached only by this jump.
                                    GoTo saved
                                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                                    ModelState.AddModelError("", String.Format("{0} {1}", RetrieveResource("ProblemSaving"), ex.Message))
                                    ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", ex.Message))
                                    p.RejectChanges()
                                    Return View(viewModel)
                                Catch ex As ValvivioValidationException
                                    For Each err As ValvivioValidationError In ex.InvalidPropertyErrors
                                        Me.ModelState.AddModelError("", err.ErrorMessage)
                                    Next
                                    ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", If(ex.InvalidPropertyErrors IsNot Nothing AndAlso ex.InvalidPropertyErrors.Count > 0, ex.InvalidPropertyErrors(0).ToString(), "unknown property errors")))
                                    p.RejectChanges()
                                    Return View(viewModel)
                                Catch ex As Exception
                                    ErrorManagement.LogError(ex.ToString)
                                    ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                                    p.RejectChanges()
                                    Return View(viewModel)
                                End Try
                            End If

                            ' An invalid or refresh-only post discards the credential and
                            ' re-renders the form with the posted values and the site list.
                            p.RejectChanges()
                            ViewData("Sites") = principal.Sites
                            Return View(viewModel)

                            saved:
                            ViewData("Sites") = principal.Sites
                            Return RedirectToAction("Details", New With {.id = personID})
                        End If
                    End If
                Else
                    ' Reached when the Parent.ID person is not found.
                    Return RedirectToAction("Search", New With {.errorMessage = RetrieveResource("CredentialOwnerNoLongerExists")})
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Processes the POST from the Credential details partial view and redisplays the Credential with the submitted site settings. 
    ''' </summary>
    ''' <param name="collection">System.Web.Mvc.FormCollection containing the latest data submitted for the CredentialSiteSetting</param>
    ''' <returns>ActionResult: a View of Credential details</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Add-Credentials")> _
    <HttpPost()> _
    Function CopyCredentialSiteSettings(collection As FormCollection) As ActionResult
        ' Follows AddCredential's POST up to binding. The person is reloaded, a fresh credential
        ' is created from the posted type and card format, the form is bound, and the per-site
        ' settings are rebuilt. The view is then re-rendered without saving.
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Try
                Dim principal As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)
                Dim personID As System.Guid
                System.Guid.TryParse(collection("Parent.ID"), personID)
                Dim p As Person = principal.People.GetPerson(personID)
                If p Is Nothing = False Then
                    Dim cardFormatID As System.Guid
                    System.Guid.TryParse(collection("CardFormatID"), cardFormatID)
                    Dim customCF As CardFormat
                    If cardFormatID <> System.Guid.Empty Then
                        customCF = ApplicationSettings.CardFormats.FirstOrDefault(Function(c As CardFormat) (c.ID = cardFormatID))
                    Else
                        customCF = Nothing
                    End If
                    Dim siteIDToCopy As Guid
                    Guid.TryParse(collection("siteIDToCopy"), siteIDToCopy)

                    'Throw personal security here
                    If (User.IsInRole("ViewVisitorsOnly") And p.Type.IsVisitor = False) OrElse (User.IsInRole("EditVisitorsOnly") And p.Type.IsVisitor = False) Then
                        p.RejectChanges()
                        Return RedirectToAction("Details", "People", New With {.id = p.ID, .errorMessage = RetrieveResource("NoFeaturePermission")})
                    Else
                        ' Pending changes are discarded and the person reloaded before the
                        ' credential is created, as in AddCredential's POST.
                        p.RejectChanges()
                        p.Refresh(False)

                        Dim parsedType As CredentialType
                        Dim c As Credential = Nothing
                        System.Enum.TryParse(collection("Type"), parsedType)

                        If parsedType = CredentialType.MobileBLE Then
                            If ApplicationSettings.AppSettings.RSAKeyExists = False Then
                                Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("NoMobileBLEConfiguration")})
                            End If
                        End If

                        c = p.Credentials.Create(parsedType, customCF)
                        If c IsNot Nothing Then
                            Dim viewModel As New CredentialWebViewModel(c)
                            Me.TryUpdateModel(Of CredentialWebViewModel)(viewModel, collection)
                            viewModel.InitializeSettingsBySiteList()

                            ' Rendered with the bound model. The person's changes are not rejected
                            ' on this path.
                            Return View(viewModel)
                        End If
                    End If
                Else
                    Return RedirectToAction("Search", New With {.errorMessage = RetrieveResource("CredentialOwnerNoLongerExists")})
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Returns a View of the indicated Credential of the views.People.Person for editing. 
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person</param>
    ''' <param name="credentialID">System.Guid of the views.People.Persons Credential object to edit</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-Credentials")> _
    <HttpGet()> _
    Function CredentialDetails(personID As System.Guid, credentialID As System.Guid, Optional errorMessage As String = "") As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Try
                ' An errorMessage passed in, such as from the POST's general-failure redirect, is
                ' shown as a model-level error.
                If Not String.IsNullOrEmpty(errorMessage) Then ModelState.AddModelError("", errorMessage)
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                ' A failed lookup refreshes the principal's People collection and retries once,
                ' before being treated as missing.
                If p Is Nothing Then
                    DirectCast(User, ValvivioPrincipal).People.Refresh(False)
                    p = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                End If
                If p Is Nothing = False Then
                    'Throw personal security here
                    If (User.IsInRole("ViewVisitorsOnly") And p.Type.IsVisitor = False) Then
                        Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("NoFeaturePermission")})
                    Else
                        ' The person is reloaded and then the credential's changes are rejected,
                        ' so the form starts from the stored values.
                        p.Refresh(False)
                        Dim selectedCredential As Credential = p.Credentials.FirstOrDefault(Function(c As Credential) (c.ID = credentialID))
                        If selectedCredential Is Nothing = False Then
                            ' An unknown credentialID falls through to the redirect to the
                            ' person's Details page.
                            selectedCredential.RejectChanges()
                            'Just give the data to the partial. We know which Person to cancel changes on because of the ID contained in the data.
                            Dim principal As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)
                            ' Uses the same 20-minute session throttle for refreshing sites,
                            ' groups and optional fields.
                            If Session("LastRefreshedSiteInfo") IsNot Nothing AndAlso Session("LastRefreshedSiteInfo") < Now Then
                                Session("LastRefreshedSiteInfo") = Now.AddMinutes(20)
                                principal.EnrolledSites.Refresh(False)
                                For Each s In principal.Sites
                                    s.Groups.Refresh(False)
                                    s.OptionalFields.Refresh(False)
                                Next
                            End If

                            Dim viewModel As New CredentialWebViewModel(selectedCredential)
                            ViewData("Sites") = principal.Sites
                            Return View(viewModel)
                        End If
                    End If
                End If
                'default return on error
                Return RedirectToAction("Details", "People", New With {.id = personID})
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")

    End Function

    ''' <summary>
    ''' Processes the POST from the Credential details partial view and attempts to save the results to the Person. 
    ''' </summary>
    ''' <param name="collection">System.Web.Mvc.FormCollection containing the latest data submitted for the Credential</param>
    ''' <returns>ActionResult: a View( of Credential details if a save error)</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Edit-Credentials")> _
    <HttpPost()> _
    Function CredentialDetails(collection As FormCollection) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Dim personID, credentialID As System.Guid
            ' The IDs come from the hidden fields Parent.ID and CredentialID. A value that fails
            ' to parse leaves Guid.Empty.
            System.Guid.TryParse(collection("Parent.ID"), personID)
            System.Guid.TryParse(collection("CredentialID"), credentialID)
            Try
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                If p Is Nothing = False Then
                    ' The person is reloaded before the credential is located, and the
                    ' credential's changes are rejected before the form is bound.
                    p.Refresh(False)
                    Dim c As Credential = p.Credentials.FirstOrDefault(Function(cred) (cred.ID = credentialID))
                    If c Is Nothing = False Then
                        'Throw personal security here
                        If Not (User.IsInRole("ViewVisitorsOnly") And p.Type.IsVisitor = False) AndAlso Not (User.IsInRole("EditVisitorsOnly") And p.Type.IsVisitor = False) Then
                            c.RejectChanges()
                            Dim viewModel As New CredentialWebViewModel(c)
                            Me.TryUpdateModel(Of CredentialWebViewModel)(viewModel, collection)

                            ' Saves the whole person, which includes the edited credential, only
                            ' when the model is valid and RefreshOnly is not set.
                            If Me.ModelState.IsValid AndAlso Not viewModel.RefreshOnly AndAlso Not (User.IsInRole("EditVisitorsOnly") And viewModel.Parent.Type.IsVisitor = False) Then
                                Try
                                    p.Save()
                                    GoTo saved
                                Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                                    ModelState.AddModelError("", String.Format("{0} {1}", RetrieveResource("ProblemSaving"), ex.Message))
                                    ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", ex.Message))
                                    p.RejectChanges()
                                    ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                                    Return View(viewModel)
                                Catch ex As ValvivioValidationException
                                    For Each err As ValvivioValidationError In ex.InvalidPropertyErrors
                                        Me.ModelState.AddModelError("", err.ErrorMessage)
                                    Next
                                    p.RejectChanges()
                                    ErrorManagement.LogError(String.Format("Unexpected validation error: {0}", If(ex.InvalidPropertyErrors IsNot Nothing AndAlso ex.InvalidPropertyErrors.Count > 0, ex.InvalidPropertyErrors(0).ToString(), "unknown property errors")))
                                    ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                                    Return View(viewModel)
                                Catch ex As Exception
                                    ' Unlike the other failures, a general exception redirects to
                                    ' the GET action with ProblemSaving as errorMessage, and that
                                    ' action adds it to ModelState.
                                    ErrorManagement.LogError(ex.ToString)
                                    Dim saveerr As String = RetrieveResource("ProblemSaving")
                                    ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                                    p.RejectChanges()
                                    Return RedirectToAction("CredentialDetails", New With {.credentialID = credentialID, .personID = personID, .errorMessage = saveerr})
                                End Try
                            End If

                            ' An invalid or refresh-only post discards changes and re-renders with
                            ' the posted values.
                            p.RejectChanges()
                            ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                            Return View(viewModel)

                            saved:
                            ViewData("Sites") = DirectCast(User, ValvivioPrincipal).Sites
                            Return RedirectToAction("Details", New With {.id = personID})
                        ElseIf (User.IsInRole("EditVisitorsOnly") And p.Type.IsVisitor = False) Then
                            p.RejectChanges()
                            Return RedirectToAction("CredentialDetails", "People", New With {.personID = p.ID, .credentialID = credentialID, .errorMessage = RetrieveResource("NoFeaturePermission")})
                        Else
                            p.RejectChanges()
                            Return RedirectToAction("Details", "People", New With {.id = p.ID, .errorMessage = RetrieveResource("NoFeaturePermission")})
                        End If
                    End If
                    ' The credential is missing after the reload, so the user is redirected to the
                    ' GET action with CredentialNoLongerExists.
                    p.RejectChanges()
                    Return RedirectToAction("CredentialDetails", New With {.credentialID = credentialID, .personID = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists")})
                End If
                'default return on error
                Return RedirectToAction("CredentialDetails", New With {.credentialID = credentialID, .personID = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists")})
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Deletes the requested credential for the given person if the person exists. 
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person being deleted from</param>
    ''' <param name="credentialID">System.Guid of Credential to delete from views.People.Person</param>
    ''' <returns>ActionResult to refresh the views.People.Person gui through javascript.
    ''' If the person no longer exists, ActionResult Redirect to Details view with an error message.</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Delete-Credentials")> _
    <HttpPost()> _
    <ValidateAntiForgeryToken()> _
    Function DeleteCredential(personID As System.Guid, credentialID As System.Guid) As ActionResult

        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Try
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                If p Is Nothing = False Then
                    'Throw personal security here
                    If (User.IsInRole("ViewVisitorsOnly") Or User.IsInRole("EditVisitorsOnly")) And (p.Type.IsVisitor = False) Then
                        Return RedirectToAction("Details", "People", New With {.id = p.ID, .errorMessage = RetrieveResource("NoFeaturePermission")})
                    End If

                    Dim c As Credential = p.Credentials.FirstOrDefault(Function(cred) (cred.ID = credentialID))
                    ' Stays empty on success, so the Details redirect then carries an empty
                    ' message.
                    Dim errorMessage As String = String.Empty

                    If c Is Nothing = False Then
                        Try
                            p.Refresh(False) 'Otherwise, database is out of sync
                            p.Credentials.Remove(c)
                            p.Save()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            errorMessage = RetrieveResource("ProblemSaving")
                        End Try
                        ' After a failed save, the error is logged and the redirect carries
                        ' ProblemSaving.
                        Return RedirectToAction("Details", New With {.id = personID, .errorMessage = errorMessage})
                    Else
                        ' An unknown credential ID returns to Details without a message.
                        Return RedirectToAction("Details", New With {.id = personID})
                    End If
                Else
                    ' A missing person also goes to Details, with CredentialNoLongerExists.
                    Return RedirectToAction("Details", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists")})
                End If
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Returns a view for adding a mobile BLE credential for the views.People.Person
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person to add the credential</param>
    ''' <param name="credentialType">Type of credential being added, must be MobileBLE</param>
    ''' <param name="credentialNumber">String of the credential number provided</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Add-Credentials")> _
    <HttpGet()> _
    Function AddMobileCredential(personID As System.Guid, credentialType As CredentialType, credentialNumber As String) As ActionResult

        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            ' The RSA key check comes first, so without a key none of the other checks run.
            If ApplicationSettings.AppSettings.RSAKeyExists = False Then
                Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("NoMobileBLEConfiguration")})
            End If

            Try
                Dim viewModel As New MobileCredentialWebViewModel()
                viewModel.PersonID = personID
                viewModel.CredentialType = credentialType

                ' Any type other than MobileBLE goes straight to AddCredential with an empty
                ' number and no custom card format.
                If credentialType <> CredentialType.MobileBLE Then
                    Return RedirectToAction("AddCredential", "People", New With {.personID = personID, .credentialType = credentialType, .credentialNumber = String.Empty, .customCardFormatID = System.Guid.Empty})
                End If

                If viewModel.Person Is Nothing Then
                    Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                End If

                'Throw personal security here
                If (User.IsInRole("ViewVisitorsOnly") And viewModel.Person.Type.IsVisitor = False) OrElse (User.IsInRole("EditVisitorsOnly") And viewModel.Person.Type.IsVisitor = False) Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("NoFeaturePermission")})
                End If

                ' RetrieveOptions fills the view's choices before rendering.
                viewModel.RetrieveOptions()
                Return View(viewModel)
            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Adds a mobile BLE credential to the views.People.Person
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person where the new credential will be added</param>
    ''' <param name="credentialType">Type of credential being added, must be MobileBLE</param>
    ''' <param name="collection">MobileCredentialWebViewModel containing the Credential number </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="Add-Credentials")> _
    <HttpPost()> _
    Function AddMobileCredential(personID As System.Guid, credentialType As CredentialType, collection As FormCollection) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            If ApplicationSettings.AppSettings.RSAKeyExists = False Then
                Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("NoMobileBLEConfiguration")})
            End If

            Dim viewModel As New MobileCredentialWebViewModel()
            Try
                viewModel.PersonID = personID
                viewModel.CredentialType = credentialType

                If viewModel.Person Is Nothing = False Then
                    'Throw personal security here - this occured in the AddCredential ActionResults
                    Me.TryUpdateModel(Of MobileCredentialWebViewModel)(viewModel, collection)

                    ' When the form is valid and ProceedWithAddMobileCredential is set, the
                    ' entered number is passed to AddCredential's GET, which stores it as the card
                    ' number with a leading ".". Otherwise the form is shown again.
                    If Me.ModelState.IsValid AndAlso viewModel.ProceedWithAddMobileCredential = True Then
                        Return RedirectToAction("AddCredential", "People", New With {.personID = viewModel.PersonID, .credentialType = viewModel.CredentialType, .credentialNumber = viewModel.CredentialNumber, .customCardFormatID = System.Guid.Empty})
                    Else
                        Return View(viewModel)
                    End If
                End If

            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
            ' Reached when the person does not resolve. The form is rendered with the model as it
            ' stands.
            Return View(viewModel)
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Sends the requested views.People.Person a credential's RegistrationKey
    ''' </summary>
    ''' <param name="personID">System.Guid of views.People.Person to send the PartialRegistrationKeyEmail to</param>
    ''' <param name="credentialID">System.Guid of views.People.Persons Credential with MobileCredential to send as RegistrationKey</param>
    ''' <returns>PartialViewResult of RegistrationKey for viewing on page</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-Credentials")> _
    <HttpGet()> _
    Function SendMobileCredentialKey(personID As System.Guid, credentialID As System.Guid) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            If ApplicationSettings.AppSettings.RSAKeyExists = False Then
                Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("NoMobileBLEConfiguration")})
            End If

            ' A full-page request ends in a redirect to Details on the credential tab, with
            ' errorMessage set when something failed. An Ajax request renders
            ' PartialRegistrationKeyEmail with the outcome in ViewData("Message").
            If Me.Request.IsAjaxRequest = False Then
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                ' A failed lookup refreshes the principal's People collection and retries once.
                If p Is Nothing Then
                    DirectCast(User, ValvivioPrincipal).People.Refresh(False)
                    p = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                End If
                If p Is Nothing Then
                    Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                ElseIf String.IsNullOrEmpty(p.Email) Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("MobileBLENoEmail"), .selectedTab = "credential-tab"})
                End If

                Dim c As Credential = p.Credentials.FirstOrDefault(Function(cred) (cred.ID = credentialID))

                If c Is Nothing Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                End If

                ' A credential that is not MobileBLE is reported the same way as a missing one.
                If c.Type <> CredentialType.MobileBLE Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                End If

                Dim subj As String = RetrieveResource("MobileBLEEmailSubject")
                ' MobileBLEEmailBody is used as a format string: {0} is the person's name and {1}
                ' is the credential's registration key.
                Dim msg As String = String.Format(RetrieveResource("MobileBLEEmailBody"), p.Name, c.RegistrationKey)

                Dim emails As New List(Of String)
                ' The list holds at most this one address. An address made only of spaces passes
                ' the IsNullOrEmpty check above but is caught here and reported as
                ' MobileBLENoEmail.
                If p.Email Is Nothing = False AndAlso Not String.IsNullOrWhiteSpace(p.Email) Then
                    emails.Add(p.Email)
                End If

                If emails.Count > 0 Then
                    ' A False result from SendEmail is reported as CouldNotSendEmail. Any other
                    ' result counts as sent.
                    If ApplicationSettings.SMTP.SendEmail(emails.ToArray, subj, msg, Nothing, False) = False Then
                        Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CouldNotSendEmail"), .selectedTab = "credential-tab"})
                    End If
                    Return RedirectToAction("Details", "People", New With {.id = personID, .selectedTab = "credential-tab"})
                Else
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("MobileBLENoEmail"), .selectedTab = "credential-tab"})
                End If

            Else
                ' Repeats the full-page lookups, but reports through the partial view where it
                ' can.
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                If p Is Nothing Then
                    DirectCast(User, ValvivioPrincipal).People.Refresh(False)
                    p = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                End If
                If p Is Nothing Then
                    Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                ElseIf String.IsNullOrEmpty(p.Email) Then
                    ' In this branch, the early no-email message is formatted with the person's
                    ' name.
                    ViewData("Message") = String.Format(RetrieveResource("MobileBLENoEmail"), p.Name)
                    Return PartialView("PartialRegistrationKeyEmail")
                End If

                Dim c As Credential = p.Credentials.FirstOrDefault(Function(cred) (cred.ID = credentialID))

                If c Is Nothing Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                End If

                If c.Type <> CredentialType.MobileBLE Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                End If

                Dim subj As String = RetrieveResource("MobileBLEEmailSubject")
                Dim msg As String = String.Format(RetrieveResource("MobileBLEEmailBody"), p.Name, c.RegistrationKey)

                Dim emails As New List(Of String)
                If p.Email Is Nothing = False AndAlso Not String.IsNullOrWhiteSpace(p.Email) Then
                    emails.Add(p.Email)
                End If

                If emails.Count > 0 Then
                    If ApplicationSettings.SMTP.SendEmail(emails.ToArray, subj, msg, Nothing, False) = False Then
                        ' Each outcome sets its own message before rendering the same partial.
                        ViewData("Message") = RetrieveResource("CouldNotSendEmail")
                        Return PartialView("PartialRegistrationKeyEmail")
                    End If
                    ViewData("Message") = RetrieveResource("EmailSent")
                    Return PartialView("PartialRegistrationKeyEmail")
                Else
                    ViewData("Message") = RetrieveResource("MobileBLENoEmail")
                    Return PartialView("PartialRegistrationKeyEmail")
                End If

            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Displays the indicated Credential's RegistrationKey in a view
    ''' </summary>
    ''' <param name="personID">System.Guid of views.People.Person to get RegistrationKey for</param>
    ''' <param name="credentialID">System.Guid of Credential from Person to get RegistrationKey from</param>
    ''' <returns>ActionResult of view of Credential's RegistrationKey</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-Credentials")> _
    <HttpGet()> _
    Function ViewMobileCredentialKey(personID As System.Guid, credentialID As System.Guid) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            ' A full-page request needs an email address and ends in a redirect to Details on the
            ' credential tab. An Ajax request renders PartialRegistrationKey with the credential
            ' itself and has no email requirement.
            If Me.Request.IsAjaxRequest = False Then
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)

                If p Is Nothing Then
                    DirectCast(User, ValvivioPrincipal).People.Refresh(False)
                    p = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                End If
                If p Is Nothing Then
                    Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                ElseIf String.IsNullOrEmpty(p.Email) Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("MobileBLENoEmail"), .selectedTab = "credential-tab"})
                End If

                Dim c As Credential = p.Credentials.FirstOrDefault(Function(cred) (cred.ID = credentialID))

                If c Is Nothing Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                End If

                If c.Type <> CredentialType.MobileBLE Then
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                End If

                ' A one-entry dictionary maps the credential ID to its registration key and is
                ' stored in ViewData before the redirect.
                Dim regkeys As New Dictionary(Of System.Guid, String)
                regkeys.Add(credentialID, c.RegistrationKey)
                ViewData("RegistrationKeys") = regkeys

                Return RedirectToAction("Details", "People", New With {.id = personID, .selectedTab = "credential-tab"})
            Else
                ' Repeats the outer principal and authentication test for the Ajax branch.
                If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
                    Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                    If p Is Nothing Then
                        DirectCast(User, ValvivioPrincipal).People.Refresh(False)
                        p = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                    End If
                    If p Is Nothing Then
                        Return RedirectToAction("Search", "People", New With {.errorMessage = RetrieveResource("PersonNoLongerExists")})
                    End If

                    Dim c As Credential = p.Credentials.FirstOrDefault(Function(cred) (cred.ID = credentialID))

                    If c Is Nothing Then
                        Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                    End If

                    If c.Type <> CredentialType.MobileBLE Then
                        Return RedirectToAction("Details", "People", New With {.id = personID, .errorMessage = RetrieveResource("CredentialNoLongerExists"), .selectedTab = "credential-tab"})
                    End If

                    ' The partial receives the whole credential as its model.
                    Return PartialView("PartialRegistrationKey", c)
                End If
                Return RedirectToAction("LogOn", "Account")
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Returns a View( of the whole views.People.Person for editing the indicated views.Visits.Visit. 
    ''' </summary>
    ''' <param name="visitID">System.Guid of the views.Visits.Visit to edit</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-Visits")> _
    <HttpGet()> _
    Function VisitDetails(personID As System.Guid, visitID As System.Guid) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            ' Both the person and the visit must resolve. The visit is then reloaded before
            ' rendering, and otherwise the user returns to the visit tab of Details.
            Dim viewModel As New VisitViewModel(visitID, personID)
            If viewModel.Person IsNot Nothing AndAlso viewModel.Visit IsNot Nothing Then
                viewModel.Visit.Refresh(False)
                Return View(viewModel)
            Else
                Return RedirectToAction("Details", "People", New With {.id = personID, .selectedTab = "#visit-tab"})
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    <ValvivioAuthorize(Roles:="Edit-Visits")> _
    <HttpPost()> _
    Function VisitDetails(personID As System.Guid, visitID As System.Guid, collection As FormCollection) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            ' The same form also carries person-search criteria, used to pick attendees. A search
            ' model is built from them and loaded on every post.
            Dim searchCriteria As New PersonSearchCriteriaViewModel()
            Dim searchModel As PeopleSearchViewModel

            If Me.TryUpdateModel(Of PersonSearchCriteriaViewModel)(searchCriteria, collection) Then
                searchModel = New PeopleSearchViewModel(searchCriteria)
            Else
                searchModel = New PeopleSearchViewModel()
            End If

            ' The search model is bound from the request again and then loaded.
            TryUpdateModel(searchModel)
            searchModel.GetPeople()

            Dim viewModel As New VisitViewModel(visitID, personID)
            ' The visit model is bound from the form before the search model is attached to it.
            TryUpdateModel(viewModel, collection)
            viewModel.PersonSearch = searchModel
            If viewModel.Person IsNot Nothing AndAlso viewModel.Visit IsNot Nothing Then

                ' Only full posts can save, and only when PerformSave is set and the model is
                ' valid. Ajax posts discard changes and re-render the AddAttendeeOptions partial.
                If Request.IsAjaxRequest = False Then
                    'just refresh the full screen
                    If viewModel.PerformSave AndAlso ModelState.IsValid Then
                        Try
                            viewModel.Save()
                            Return RedirectToAction("Details", New With {.id = viewModel.PersonID, .selectedTab = "#visit-tab"})
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            ' When the save fails, the pending person changes are rejected and the
                            ' form is re-rendered with ProblemSaving.
                            If viewModel.Person IsNot Nothing Then
                                viewModel.Person.RejectChanges()
                            Else
                                viewModel.Visit.RejectChanges()
                            End If
                            ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                        Finally
                            ' The Finally block clears PerformSave whatever the outcome, so the
                            ' re-rendered model does not carry the save request forward.
                            viewModel.PerformSave = False
                        End Try
                    End If
                    Return View(viewModel)
                Else
                    ' Ajax posts never save. The changes are rejected before the attendee options
                    ' partial is rendered.
                    If viewModel.Person IsNot Nothing Then
                        viewModel.Person.RejectChanges()
                    Else
                        viewModel.Visit.RejectChanges()
                    End If
                    Return PartialView("AddAttendeeOptions", viewModel)
                End If
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    <ValvivioAuthorize(Roles:="Add-Visits")> _
    <HttpGet()> _
    Function AddVisit(personID As System.Guid) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            ' The person is reloaded, then ScheduleVisit creates a visit and the view model keeps
            ' its ID. A SecurityException from scheduling returns to Details with its message.
            Dim viewModel As New VisitViewModel(personID)
            If viewModel.Person IsNot Nothing Then
                viewModel.Person.Refresh(False)
                Try
                    ' Setting VisitID is what gives the view model its Visit for the view.
                    viewModel.VisitID = viewModel.Person.ScheduleVisit().ID
                    Return View(viewModel)
                Catch ex As SecurityException
                    Return RedirectToAction("Details", "People", New With {.id = personID, .errormessage = ex.Message, .selectedTab = "#visit-tab"})
                End Try
            End If
            Return RedirectToAction("Details", "People", New With {.id = personID, .selectedTab = "#visit-tab"})
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    <ValvivioAuthorize(Roles:="Add-Visits")> _
    <HttpPost()> _
    Function AddVisit(personID As System.Guid, collection As FormCollection) As ActionResult
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            ' Search criteria posted with the form are built into a search model and loaded, as in
            ' the VisitDetails POST.
            Dim searchCriteria As New PersonSearchCriteriaViewModel()
            Dim searchModel As PeopleSearchViewModel

            If Me.TryUpdateModel(Of PersonSearchCriteriaViewModel)(searchCriteria, collection) Then
                searchModel = New PeopleSearchViewModel(searchCriteria)
            Else
                searchModel = New PeopleSearchViewModel()
            End If

            TryUpdateModel(searchModel)
            searchModel.GetPeople()

            Dim viewModel As New VisitViewModel()

            Try
                viewModel.PersonID = personID
                ' Each post schedules a new visit on the person, and the form is then bound onto
                ' that visit.
                viewModel.VisitID = viewModel.Person.ScheduleVisit().ID 'Now, visitViewModel.Visit is set.
            Catch ex As SecurityException
                Return RedirectToAction("Details", "People", New With {.id = personID, .errormessage = ex.Message, .selectedTab = "#visit-tab"})
            End Try

            ' Form values are bound onto the new visit's view model before the checks below.
            TryUpdateModel(viewModel, collection)
            viewModel.PersonSearch = searchModel
            If viewModel.Person IsNot Nothing AndAlso viewModel.Visit IsNot Nothing Then

                If Me.Request.IsAjaxRequest = False Then
                    If viewModel.PerformSave AndAlso ModelState.IsValid Then
                        Try
                            viewModel.Save()
                            Return RedirectToAction("Details", New With {.id = viewModel.PersonID, .selectedTab = "#visit-tab"})
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            ModelState.AddModelError("", RetrieveResource("ProblemSaving"))
                        Finally
                            viewModel.PerformSave = False
                        End Try
                    End If

                    ' The visit's changes are discarded on every path that does not redirect after
                    ' a successful save.
                    viewModel.Visit.RejectChanges()
                    Return View(viewModel)

                Else

                    ' Ajax posts never save. They discard the visit's changes and render the
                    ' attendee options partial.
                    viewModel.Visit.RejectChanges()
                    Return PartialView("AddAttendeeOptions", viewModel)


                End If
            End If
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Refreshes the Person record database contents to populate the views.People.Person GUI with the latest information from the db. 
    ''' </summary>
    ''' <param name="id">System.Guid of the views.People.Person to refresh</param>
    ''' <returns>ActionResult of a view of the views.People.Person</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People")> _
    <HttpGet()> _
    Function Refresh(id As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated Then
            ' RejectChanges followed by Refresh(False) drops pending edits and reloads the person.
            ' The shared optional fields, enrolled sites and each site's groups and fields are
            ' reloaded too, without the 20-minute throttle used elsewhere. The request then
            ' redirects to Details.
            Try
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(id)
                If p Is Nothing = False Then
                    p.RejectChanges()
                    p.Refresh(False)
                    Dim curr As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)
                    ' The common and site optional-field lists come from ApplicationSettings, not
                    ' from the principal.
                    ApplicationSettings.CommonOptionalFields.Refresh(False)
                    ApplicationSettings.SiteOptionalFields.Refresh(False)
                    curr.EnrolledSites.Refresh(False)
                    For Each s In curr.Sites
                        s.Groups.Refresh(False)
                        s.OptionalFields.Refresh(False)
                    Next
                    ViewData("Sites") = curr.Sites
                    ViewData("Type") = p.Type.ID

                    Return RedirectToAction("Details", New With {.id = id})
                End If

            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Refreshes the Person record database contents to populate the views.People.Person GUI with the latest credential information from the db. 
    ''' </summary>
    ''' <param name="personID">System.Guid of the views.People.Person to refresh</param>
    ''' <returns>ActionResult redirecting the credential details view</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-Credentials, View-People")> _
    <HttpGet()> _
    Function RefreshCredentials(personID As System.Guid, credentialID As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated Then
            Try
                Dim p As Person = DirectCast(User, ValvivioPrincipal).People.GetPerson(personID)
                If p Is Nothing = False Then
                    ' Works like Refresh, without reloading the common optional fields. The
                    ' request ends at CredentialDetails for the given credential.
                    p.RejectChanges()
                    p.Refresh(False)
                    Dim principal As ValvivioPrincipal = DirectCast(User, ValvivioPrincipal)
                    ' Enrolled sites and each site's groups and optional fields are reloaded on
                    ' every call.
                    principal.EnrolledSites.Refresh(False)
                    For Each s In principal.Sites
                        s.Groups.Refresh(False)
                        s.OptionalFields.Refresh(False)
                    Next
                    ViewData("Sites") = principal.Sites

                    Return RedirectToAction("CredentialDetails", New With {.personID = personID, .credentialID = credentialID})
                End If

            Catch ex As SecurityException
                Return RedirectToAction("Search", "People", New With {.errorMessage = ex.Message})
            End Try
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function


    ''' <summary>
    ''' Allows the viewing of information contained in views.Visits.Visit detail information
    ''' </summary>
    ''' <param name="visitID">System.Guid of views.Visits.Visit</param>
    ''' <returns>ActionResult of PartialView("AttendeesList") of the views.Visits.Visit for viewing info</returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-Visits")> _
    <HttpGet()> _
    Function ViewAttendeesList(personID As System.Guid, visitID As System.Guid) As ActionResult
        If Me.User.Identity.IsAuthenticated Then
            ' The view model is built from the visit and person IDs, and its Visit is handed
            ' straight to the AttendeesList partial.
            Dim viewModel As New VisitViewModel(visitID, personID)

            Return PartialView("AttendeesList", viewModel.Visit)
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

    ''' <summary>
    ''' Refreshes the Transactions grid in the views.People.Person view
    ''' </summary>
    ''' <param name="personID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ValvivioAuthorize(Roles:="View-People")> _
    <HttpGet()> _
    Function RefreshTransactions(personID As System.Guid)
        If Me.User.Identity.IsAuthenticated Then
            Dim pv As New PersonWebViewModel
            ' Assigning the ID is what gives the view model its Transactions for the partial.
            pv.ID = personID
            Return PartialView("Transactions", pv.Transactions)
        End If
        Return RedirectToAction("LogOn", "Account")
    End Function

#Region " To Main Screen functionality "
    Function ReturnToMain() As ActionResult
        ' ValvivioPrincipal users go to Home/Index, and everyone else goes to Account/LogOn.
        If TypeOf User Is ValvivioPrincipal AndAlso Me.User.Identity.IsAuthenticated Then
            Return RedirectToAction("Index", "Home")
        Else
            Return RedirectToAction("LogOn", "Account")
        End If
    End Function
#End Region
End Class
End Namespace
