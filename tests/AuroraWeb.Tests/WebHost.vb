Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Caching
Imports System.Web.Hosting
Imports System.Web.Script.Serialization
Imports System.Web.Security
Imports Valvivio

''' <summary>
''' Test helper: hosts the built site (001_AuroraWeb/src) in this process through ASP.NET's
''' ApplicationHost and sends it requests with the cookies it sets, so views render for real.
''' One site per database port is started on first use and kept for the test run (views compile
''' once); each WebHost is one browser (its own cookies). Usage:
'''   Using site = WebHost.Start() : site.SignInAs("admin") : Dim page = site.Get("/Home/Index") ...
''' Test data: site.AddUser(name, roles...), site.Site.Execute(sql, "@Name", value...); code in the
''' site's AppDomain: site.Site.Run(Function() ...).
''' </summary>
Public Class WebHost
    Implements IDisposable

    Private Shared ReadOnly Sites As New Dictionary(Of String, SiteHost)
    Private ReadOnly _cookies As New Dictionary(Of String, String)

    ''' <summary>
    ''' The site's AppDomain side: runs requests and code there.
    ''' </summary>
    Public ReadOnly Property Site As SiteHost

    Public Shared ReadOnly Property DatabasePort As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")

    ''' <summary>
    ''' The checkout's 001_AuroraWeb folder (this assembly runs from tests/AuroraWeb.Tests/bin/Debug/net48).
    ''' </summary>
    Public Shared ReadOnly Property WebFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "001_AuroraWeb"))

    Private Sub New(site As SiteHost)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' A browser on the site whose database is 127.0.0.1,databasePort (SQLSERVER_PORT by default;
    ''' a port nobody listens on gives the site with its database down).
    ''' </summary>
    Public Shared Function Start(Optional databasePort As String = Nothing) As WebHost
        databasePort = If(databasePort, WebHost.DatabasePort)
        SyncLock Sites
            If Not Sites.ContainsKey(databasePort) Then Sites(databasePort) = SiteHost.Create(databasePort)
            Return New WebHost(Sites(databasePort))
        End SyncLock
    End Function

    ''' <summary>
    ''' Signs the user in as LogOn does after its licence and seat checks (which stay in force):
    ''' ValvivioPrincipal.SignIn, the forced password change (password to newPassword) when the user
    ''' must change it, then the cached principal and the forms and culture cookies. False when the
    ''' user must still change the password (no newPassword).
    ''' </summary>
    Public Function SignInAs(userName As String, Optional password As String = "admin", Optional newPassword As String = "Aurora-Web-1") As Boolean
        Dim cookies As String() = Site.SignIn(userName, password, newPassword)
        Array.ForEach(cookies, AddressOf Remember)
        Return cookies.Length > 0
    End Function

    ''' <summary>
    ''' A user with the roles, enrolled in every site, whose password is "admin" and must be changed
    ''' at the first sign-in (as the seeded admin, whose salt it takes); a user of that name is replaced.
    ''' </summary>
    Public Sub AddUser(userName As String, ParamArray roles As String())
        Site.Execute("DELETE FROM ValvivioPrincipalRoles WHERE Principal_ID IN (SELECT ID FROM ValvivioPrincipal WHERE UserName = @UserName)", "@UserName", userName)
        Site.Execute("DELETE FROM ValvivioPrincipal WHERE UserName = @UserName", "@UserName", userName)
        Dim id As Guid = Guid.NewGuid()
        Site.Execute("INSERT INTO ValvivioPrincipal (ID, UserName, PasswordHash, PasswordSalt, RequiresPasswordReset) VALUES (@ID, @UserName, @PasswordHash, @PasswordSalt, 1)",
                     "@ID", id, "@UserName", userName, "@PasswordHash", ValvivioPrincipal.HashPassword("admin", "AAECAwQFBgcICQoLDA0ODw=="), "@PasswordSalt", "AAECAwQFBgcICQoLDA0ODw==")
        Site.Execute("INSERT INTO ValvivioPrincipalSites (Principal_ID, Site_ID) SELECT @ID, ID FROM Site WHERE Deleted = 0", "@ID", id)
        For Each role As String In roles
            Site.Execute("INSERT INTO ValvivioPrincipalRoles (Principal_ID, RoleName) VALUES (@ID, @RoleName)", "@ID", id, "@RoleName", role)
        Next
    End Sub

    Public Function [Get](url As String, ParamArray headers As String()) As Response
        Return Send("GET", url, Nothing, headers)
    End Function

    ''' <summary>
    ''' Posts the fields (name, value, name, value...) form-encoded.
    ''' </summary>
    Public Function Post(url As String, ParamArray fields As String()) As Response
        Dim body As String = String.Join("&", Enumerable.Range(0, fields.Length \ 2).Select(Function(i) HttpUtility.UrlEncode(fields(2 * i)) & "=" & HttpUtility.UrlEncode(fields(2 * i + 1))))
        Return Send("POST", url, Encoding.UTF8.GetBytes(body), {"Content-Type", "application/x-www-form-urlencoded"})
    End Function

    ''' <summary>
    ''' Sends a request with this browser's cookies and headers (name, value...) and keeps the
    ''' cookies the response sets.
    ''' </summary>
    Public Function Send(verb As String, url As String, body As Byte(), headers As String()) As Response
        Dim allHeaders As New List(Of String) From {"Cookie", String.Join("; ", _cookies.Select(Function(c) c.Key & "=" & c.Value))}
        allHeaders.AddRange(headers)
        Dim answer As Response = Site.Send(verb, url, body, allHeaders.ToArray())
        For Each header In answer.Headers.Where(Function(h) h.Key = "Set-Cookie")
            Remember(header.Value)
        Next
        Return answer
    End Function

    ''' <summary>
    ''' The form of a page whose action starts with the given address, filled as a browser would.
    ''' </summary>
    Public Function Form(page As Response, action As String) As PostedForm
        Dim body As RegularExpressions.Match = RegularExpressions.Regex.Matches(page.Text, "<form action=""([^""]*)""[^>]*>(.*?)</form>", RegularExpressions.RegexOptions.Singleline).Cast(Of RegularExpressions.Match)().First(Function(m) HttpUtility.HtmlDecode(m.Groups(1).Value).StartsWith(action))
        Return New PostedForm(Me, HttpUtility.HtmlDecode(body.Groups(1).Value), body.Groups(2).Value)
    End Function

    Public Function Cookie(name As String) As String
        Return If(_cookies.ContainsKey(name), _cookies(name), Nothing)
    End Function

    ''' <summary>
    ''' Keeps a Set-Cookie value; an empty one (as sign-out sends) removes the cookie.
    ''' </summary>
    Private Sub Remember(setCookie As String)
        Dim pair As String() = setCookie.Split(";"c)(0).Split({"="c}, 2)
        If pair(1) = "" Then _cookies.Remove(pair(0)) Else _cookies(pair(0)) = pair(1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _cookies.Clear()
    End Sub
End Class

''' <summary>
''' One answer of the site: status, headers (Location, Set-Cookie...) and body.
''' </summary>
<Serializable>
Public Class Response
    Public Property Status As Integer = 200
    Public ReadOnly Property Headers As New List(Of KeyValuePair(Of String, String))
    Public Property Body As Byte() = {}

    Public ReadOnly Property Text As String
        Get
            Return Encoding.UTF8.GetString(Body)
        End Get
    End Property

    Public ReadOnly Property Header(name As String) As String
        Get
            Return Headers.Where(Function(h) String.Equals(h.Key, name, StringComparison.OrdinalIgnoreCase)).Select(Function(h) h.Value).FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property Location As String
        Get
            Return HttpUtility.UrlDecode(Header("Location"))
        End Get
    End Property
End Class

''' <summary>
''' Lives in the site's AppDomain (this assembly is copied into a temporary copy of the site's
''' bin, whose Web.config points at the test database; the copy is deleted when the run ends).
''' </summary>
Public Class SiteHost
    Inherits MarshalByRefObject

    Private Const Address As String = "127.0.0.1"

    Friend Shared Function Create(databasePort As String) As SiteHost
        Dim copy As String = Path.Combine(Path.GetTempPath(), $"aurora-web-tests-{Process.GetCurrentProcess().Id}-{databasePort}")
        FileIO.FileSystem.CopyDirectory(Path.Combine(WebHost.WebFolder, "src"), copy, True)
        File.Copy(GetType(SiteHost).Assembly.Location, Path.Combine(copy, "bin", "AuroraWeb.Tests.dll"), True)
        Dim config As String = Path.Combine(copy, "Web.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("127.0.0.1,14330", "127.0.0.1," & databasePort))
        ' Mono's ASP.NET compiles the VB views with the vbnc found on PATH.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(WebHost.WebFolder, "host") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim host As SiteHost = ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", copy)
        ' The first request starts the application (Application_Start names it for SoftwareConnections).
        host.Send("GET", "/Account/LogOn", Nothing, {})
        ' At the end: the copy, the compiled views and the shadow copies of the site's assemblies go.
        Dim leftovers As String() = {copy}.Concat(host.Run(Function() {HttpRuntime.CodegenDir, Path.Combine(AppDomain.CurrentDomain.SetupInformation.CachePath, AppDomain.CurrentDomain.SetupInformation.ApplicationName)})).ToArray()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Array.ForEach(leftovers.Where(AddressOf Directory.Exists).ToArray(), Sub(folder) Directory.Delete(folder, True))
        Return host
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Send(verb As String, url As String, body As Byte(), headers As String()) As Response
        Dim parts As String() = url.TrimStart("/"c).Split({"?"c}, 2)
        Dim request As New WorkerRequest(parts(0), If(parts.Length > 1, parts(1), ""), verb, body, headers)
        HttpRuntime.ProcessRequest(request)
        request.Done.Wait()
        Return request.Answer
    End Function

    ''' <summary>
    ''' Runs code in the site's AppDomain (a lambda that captures nothing). The site's exceptions
    ''' cannot cross AppDomains, so a failure comes back as an Exception with their text.
    ''' </summary>
    Public Function Run(Of T)(code As Func(Of T)) As T
        Try
            Return code()
        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function

    Public Sub Run(code As Action)
        Run(Function()
                code()
                Return True
            End Function)
    End Sub

    ''' <summary>
    ''' Runs SQL on the site's database with parameters (name, value...): test data.
    ''' </summary>
    Public Sub Execute(sql As String, ParamArray parameters As Object())
        DAL.ExecuteNonQuery(sql, parameters)
    End Sub

    Public Function SignIn(userName As String, password As String, newPassword As String) As String()
        Dim principal As ValvivioPrincipal = ValvivioPrincipal.SignIn(ValvivioPrincipal.FindPrincipalRow(userName), IPAddress.Parse(Address))
        If Not principal.Identity.IsAuthenticated AndAlso Not String.IsNullOrEmpty(newPassword) Then ValvivioPrincipal.ChangeLoggedInUserPassword(userName, password, newPassword, IPAddress.Parse(Address))
        If Not principal.Identity.IsAuthenticated Then
            principal.Dispose()
            Return {}
        End If
        principal.Refresh(False)
        Dim userData As String = New JavaScriptSerializer().Serialize(New CustomPrincipalSerializeModel() With {.UserName = userName, .ID = principal.ID})
        Dim ticket As New FormsAuthenticationTicket(1, userName & Address, Date.Now, Date.Now.AddMinutes(20), False, userData)
        Dim key As String = principal.ID.ToString.ToUpper & Address
        HttpRuntime.Cache.Insert(key, principal, Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(20), CacheItemPriority.High, Nothing)
        Return {FormsAuthentication.FormsCookieName & "=" & FormsAuthentication.Encrypt(ticket), "culture=" & principal.Preferences.PreferredCulture.Name}
    End Function

    ''' <summary>
    ''' A request as a browser sends it; captures the status, headers and body of the answer.
    ''' </summary>
    Private Class WorkerRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly _path As String
        Private ReadOnly _verb As String
        Private ReadOnly _body As Byte()
        Private ReadOnly _headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _output As New MemoryStream()
        Public ReadOnly Answer As New Response()
        Public ReadOnly Done As New ManualResetEventSlim()

        Public Sub New(page As String, query As String, verb As String, body As Byte(), headers As String())
            MyBase.New(page, query, TextWriter.Null)
            _path = "/" & page
            _verb = verb
            _body = If(body, {})
            For index As Integer = 0 To headers.Length - 2 Step 2
                _headers(headers(index)) = headers(index + 1)
            Next
            _headers("Content-Length") = _body.Length.ToString()
        End Sub

        Public Overrides Function GetUriPath() As String
            Return _path
        End Function

        Public Overrides Function GetFilePath() As String
            Return _path
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function

        Public Overrides Function GetRawUrl() As String
            Return _path & If(GetQueryString() = "", "", "?" & GetQueryString())
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return _verb
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
        End Function

        Public Overrides Function GetUnknownRequestHeader(name As String) As String
            Return If(_headers.ContainsKey(name), _headers(name), Nothing)
        End Function

        Public Overrides Function GetUnknownRequestHeaders() As String()()
            Return _headers.Where(Function(h) GetKnownRequestHeaderIndex(h.Key) < 0).Select(Function(h) New String() {h.Key, h.Value}).ToArray()
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return _body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
            Answer.Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
            Answer.Headers.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
            _output.Write(data, 0, length)
        End Sub

        Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
            Dim content As Byte() = File.ReadAllBytes(filename)
            _output.Write(content, CInt(offset), CInt(If(length < 0, content.Length - offset, length)))
        End Sub

        Public Overrides Sub EndOfRequest()
            Answer.Body = _output.ToArray()
            Done.Set()
        End Sub
    End Class
End Class
