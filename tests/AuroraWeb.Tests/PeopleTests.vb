Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' A user of its own with two sites of its own (a card panel each, groups of the same numbers),
''' written straight into the test database, so the people tests see only their own people.
''' </summary>
Public Class PeopleSite
    ''' <summary>
    ''' The user name ends in 8 hex digits from a new GUID, so each PeopleSite gets a name no
    ''' earlier run shares; tests reuse it as surname, site name and search text, so a search by it
    ''' matches only this instance's people.
    ''' </summary>
    Public ReadOnly UserName As String = "people-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Public ReadOnly UserID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' SiteIDs, PanelIDs and GroupIDs run in step: the constructor loop gives site i the panel
    ''' PanelIDs(i) and the group GroupIDs(i), and tests rely on index 0 being the site AddPerson
    ''' enrolls people in.
    ''' </summary>
    Public ReadOnly SiteIDs As Guid() = {Guid.NewGuid(), Guid.NewGuid()}
    Public ReadOnly PanelIDs As Guid() = {Guid.NewGuid(), Guid.NewGuid()}
    Public ReadOnly GroupIDs As Guid() = {Guid.NewGuid(), Guid.NewGuid()}
    ''' <summary>
    ''' These two type IDs are shared by every instance. AddPerson falls back to EmployeeTypeID, and
    ''' the InlineData of VisitorsOnlyUser_DeletesVisitorsOnly repeats both GUIDs as text, so a
    ''' change here must be made there too.
    ''' </summary>
    Public Shared ReadOnly EmployeeTypeID As New Guid("7d1b3a52-0c4e-4b8e-9f61-3c2a9e5b0a01")
    Public Shared ReadOnly VisitorTypeID As New Guid("7d1b3a52-0c4e-4b8e-9f61-3c2a9e5b0a02")
    ''' <summary>
    ''' Field initializers run before the constructor body, so Browser is already started when the
    ''' constructor's Execute calls and SignInAs use it.
    ''' </summary>
    Public ReadOnly Browser As WebHost = WebHost.Start()

    ''' <summary>
    ''' With no roles given, the user gets the full set of people, credential and visit roles;
    ''' IsWebEnabled is added to whatever list is used, including a short one such as the
    ''' visitors-only test passes.
    ''' </summary>
    Public Sub New(ParamArray roles As String())
        If roles.Length = 0 Then roles = {"View-People", "Add-People", "Edit-People", "Delete-People", "Edit-OptionalFieldValues", "Add-PersonPhotos", "Delete-PersonPhotos",
                                          "View-Credentials", "Add-Credentials", "Edit-Credentials", "Delete-Credentials", "View-Visits", "Add-Visits", "Edit-Visits"}
        ' The principal row is written before the role and site rows, which carry its ID as
        ' Principal_ID.
        Execute("INSERT INTO ValvivioPrincipal (ID, UserName, RequiresPasswordReset) VALUES (@ID, @Name, 0)", "@ID", UserID, "@Name", UserName)
        For Each role As String In roles.Concat({"IsWebEnabled"})
            Execute("INSERT INTO ValvivioPrincipalRoles (Principal_ID, RoleName) VALUES (@ID, @Role)", "@ID", UserID, "@Role", role)
        Next
        ' Two sites are built alike. Each gets one panel of number 1 and one group of number 1
        ' named Staff, so the two groups differ only by ID; the copy-settings test depends on the
        ' second site having a group of the same number as the first.
        For index As Integer = 0 To 1
            Execute("INSERT INTO Site (ID, Name) VALUES (@ID, @Name)", "@ID", SiteIDs(index), "@Name", $"{UserName} site {index}")
            Execute("INSERT INTO ValvivioPrincipalSites (Principal_ID, Site_ID) VALUES (@ID, @Site)", "@ID", UserID, "@Site", SiteIDs(index))
            Execute("INSERT INTO Panel (ID, Site_ID, Type, SerialNumber, Password, Name, Number) VALUES (@ID, @Site, 0, 'P1', '0', 'Front panel', 1)", "@ID", PanelIDs(index), "@Site", SiteIDs(index))
            Execute("INSERT INTO [Group] (ID, Number, Name, Active) VALUES (@ID, 1, 'Staff', 1)", "@ID", GroupIDs(index))
            Execute("INSERT INTO SiteGroups (Site_ID, Group_ID) VALUES (@Site, @ID)", "@Site", SiteIDs(index), "@ID", GroupIDs(index))
        Next
        ' Sign-in comes last, once the user, roles and sites exist; a refused sign-in fails the
        ' test while the fixture is still being built.
        Assert.True(Browser.SignInAs(UserName))
    End Sub

    ''' <summary>
    ''' The parameters stay one flat list of name, value, name, value, passed on unchanged to the
    ''' host's Execute.
    ''' </summary>
    Public Sub Execute(sql As String, ParamArray parameters As Object())
        Browser.Site.Execute(sql, parameters)
    End Sub

    Public Function Count(table As String, where As String, ParamArray parameters As Object()) As Integer
        Return CInt(Scalar($"SELECT COUNT(*) FROM {table} WHERE {where}", parameters))
    End Function

    ' A value read from the test database with parameters (name, value...).
    Public Function Scalar(sql As String, ParamArray parameters As Object()) As String
        ' Each call opens its own connection to the Aurora database on loopback at
        ' WebHost.DatabasePort, apart from any connection the hosted site holds, and closes it
        ' when the Using block ends.
        Using connection As New SqlClient.SqlConnection($"Data Source=127.0.0.1,{WebHost.DatabasePort};Initial Catalog=Aurora;User ID=sa;Password=AccessControl1;Integrated Security=False"), command As New SqlClient.SqlCommand(sql, connection)
            ' Parameters are read in pairs: with four items the loop visits indexes 0 and 2,
            ' adding (0, 1) and (2, 3); an odd last item has no partner and is skipped.
            For index As Integer = 0 To parameters.Length - 2 Step 2
                command.Parameters.AddWithValue(CStr(parameters(index)), parameters(index + 1))
            Next
            connection.Open()
            ' Convert.ToString gives an empty string when the query returns no row or NULL, and a
            ' GUID column comes back in its string form, which callers then pass on as a parameter
            ' value.
            Return Convert.ToString(command.ExecuteScalar())
        End Using
    End Function

    ' A person enrolled in the first site, written straight into the database.
    Public Function AddPerson(surname As String, Optional typeID As Guid? = Nothing, Optional email As String = Nothing) As Guid
        ' Every person added here has the given name Ann, which the visits test expects in the
        ' attendee list. A missing e-mail is sent as DBNull so the column is stored as NULL; CObj
        ' lets If pick between the string and DBNull. The type defaults to employee.
        Dim id As Guid = Guid.NewGuid()
        Execute("INSERT INTO Person (ID, GivenName, Surname, Email, PersonType_ID) VALUES (@ID, 'Ann', @Surname, @Email, @Type)", "@ID", id, "@Surname", surname, "@Email", If(CObj(email), DBNull.Value), "@Type", If(typeID, EmployeeTypeID))
        ' The person is enrolled only in the first site, with intrusion user number 0.
        Execute("INSERT INTO PersonSettingsBySite (Person_ID, Site_ID, IntrusionUserNumber) VALUES (@ID, @Site, 0)", "@ID", id, "@Site", SiteIDs(0))
        Return id
    End Function

    ' The form of a page whose action starts with the given address, filled as a browser would.
    Public Function Form(page As Response, action As String) As PostedForm
        ' Delegates to the host, which picks the form whose action starts with the given address.
        Return Browser.Form(page, action)
    End Function
End Class

''' <summary>
''' The fields a form posts (inputs, ticked boxes, selected options, text areas), to change and send.
''' </summary>
Public Class PostedForm
    ''' <summary>
    ''' Fields is a list of pairs rather than a dictionary because names may repeat (the hour and
    ''' minute selects share a name, and several group boxes can be posted) and because the page
    ''' order is kept in the post.
    ''' </summary>
    Private ReadOnly _browser As WebHost
    Public ReadOnly Action As String
    Public ReadOnly Fields As New List(Of KeyValuePair(Of String, String))

    Public Sub New(browser As WebHost, action As String, html As String)
        _browser = browser
        Me.Action = action
        ' One pattern finds each input tag, each whole select and each whole textarea; Singleline
        ' lets the lazy .*? cross line breaks and stop at the first closing tag.
        For Each element As Match In Regex.Matches(html, "<input\s[^>]*>|<select\s[^>]*>.*?</select>|<textarea\s[^>]*>.*?</textarea>", RegexOptions.Singleline)
            ' Reads a double-quoted attribute from the element's opening tag and HTML-decodes it;
            ' the whitespace required before the name means "name" does not match inside
            ' "data-name", and a missing attribute yields an empty string.
            Dim attributes As Func(Of String, String) = Function(name) HttpUtility.HtmlDecode(Regex.Match(element.Value, "^<\w+[^>]*?\s" & name & "=""([^""]*)""").Groups(1).Value)
            Dim fieldName As String = attributes("name")
            ' Elements without a name are skipped, as a browser leaves them out of a post.
            If fieldName = "" Then Continue For
            If element.Value.StartsWith("<select") Then
                ' An option without a value posts its text.
                Dim options As List(Of Match) = Regex.Matches(element.Value, "<option([^>]*)>([^<]*)</option>").Cast(Of Match)().ToList()
                ' The option whose attributes contain "selected" wins, else the first option; a
                ' select with no options adds no field at all.
                Dim chosen As Match = If(options.FirstOrDefault(Function(o) o.Groups(1).Value.Contains("selected")), options.FirstOrDefault())
                Dim optionValue As Match = If(chosen Is Nothing, Nothing, Regex.Match(chosen.Groups(1).Value, "value=""([^""]*)"""))
                ' The option's value attribute is posted when present, otherwise its text,
                ' decoded.
                If chosen IsNot Nothing Then Add(fieldName, HttpUtility.HtmlDecode(If(optionValue.Success, optionValue.Groups(1).Value, chosen.Groups(2).Value)))
            ElseIf element.Value.StartsWith("<textarea") Then
                ' Everything between the opening tag and the closing tag is taken, minus all
                ' leading CR and LF characters, then decoded.
                Add(fieldName, HttpUtility.HtmlDecode(Regex.Match(element.Value, ">(.*)</textarea>", RegexOptions.Singleline).Groups(1).Value.TrimStart(ControlChars.Cr, ControlChars.Lf)))
            ElseIf Not {"file", "submit"}.Contains(attributes("type")) AndAlso (Not {"checkbox", "radio"}.Contains(attributes("type")) OrElse Regex.IsMatch(element.Value, "\schecked")) Then
                Add(fieldName, attributes("value"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Always appends, even when the name is already present, and returns the form so calls chain.
    ''' </summary>
    Public Function Add(name As String, value As String) As PostedForm
        Fields.Add(New KeyValuePair(Of String, String)(name, value))
        Return Me
    End Function

    ' Gives the first field of that name the value (a ticked box: "true"), or adds it.
    Public Function [Set](name As String, value As String) As PostedForm
        ' Only the first field of that name is replaced; later fields of the same name stay, which
        ' is why the visits test removes the time fields before adding both parts.
        Dim index As Integer = Fields.FindIndex(Function(f) f.Key = name)
        If index < 0 Then Return Add(name, value)
        Fields(index) = New KeyValuePair(Of String, String)(name, value)
        Return Me
    End Function

    ''' <summary>
    ''' First throws InvalidOperationException when no field has the name, so a missing field fails
    ''' the test there.
    ''' </summary>
    Public Function Value(name As String) As String
        Return Fields.First(Function(f) f.Key = name).Value
    End Function

    ''' <summary>
    ''' Fields are flattened into name, value, name, value for the host's Post; passing an action
    ''' sends the same fields to another address, as the copy-settings test does.
    ''' </summary>
    Public Function Post(Optional action As String = Nothing) As Response
        Return _browser.Post(If(action, Me.Action), Fields.SelectMany(Function(f) {f.Key, f.Value}).ToArray())
    End Function

    ' Posts multipart/form-data with one file, as a file input sends it.
    Public Function PostFile(fieldName As String, fileName As String, contentType As String, content As Byte()) As Response
        ' A boundary made from a new GUID is not expected in the fields or the file, where it
        ' would end a part early.
        Dim boundary As String = "----form" & Guid.NewGuid().ToString("N")
        Dim body As New MemoryStream()
        ' Text is written as UTF-8 bytes; GetByteCount gives the length of exactly those bytes.
        Dim write As Action(Of String) = Sub(text) body.Write(Encoding.UTF8.GetBytes(text), 0, Encoding.UTF8.GetByteCount(text))
        For Each field In Fields
            ' Each field becomes its own part in list order, its value written raw.
            write($"--{boundary}{vbCrLf}Content-Disposition: form-data; name=""{field.Key}""{vbCrLf}{vbCrLf}{field.Value}{vbCrLf}")
        Next
        ' The file part comes after all fields; an empty file name and empty content are still
        ' sent, as a browser sends an untouched file input.
        write($"--{boundary}{vbCrLf}Content-Disposition: form-data; name=""{fieldName}""; filename=""{fileName}""{vbCrLf}Content-Type: {contentType}{vbCrLf}{vbCrLf}")
        body.Write(content, 0, content.Length)
        ' The closing boundary carries the trailing "--" that ends the body.
        write($"{vbCrLf}--{boundary}--{vbCrLf}")
        ' The boundary has to go in the Content-Type header too; this always posts to the form's
        ' own action.
        Return _browser.Send("POST", Action, body.ToArray(), {"Content-Type", "multipart/form-data; boundary=" & boundary})
    End Function
End Class

''' <summary>
''' A mail server on 127.0.0.1 that keeps the messages it receives (SMTP as SmtpClient speaks it).
''' </summary>
Public Class MailSink
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system choose a free port, read back through Port once the listener has
    ''' started.
    ''' </summary>
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' A BlockingCollection lets the test thread wait in TryTake while the accept loop adds
    ''' messages from another thread.
    ''' </summary>
    Public ReadOnly Messages As New Concurrent.BlockingCollection(Of String)

    Public Sub New()
        _listener.Start()
        ' Clients are served one at a time, each until it sends QUIT or closes the connection; the
        ' task itself is never awaited.
        Dim unused = Task.Run(Sub()
                                  Try
                                      While True
                                          Using client As TcpClient = _listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                                              ' The greeting goes first; every command except DATA
                                              ' and QUIT then gets "250 ok", so EHLO, MAIL and
                                              ' RCPT are all accepted without checks.
                                              writer.WriteLine("220 sink")
                                              Dim line As String = reader.ReadLine()
                                              While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                                                  If line.StartsWith("DATA") Then
                                                      writer.WriteLine("354 go on")
                                                      Dim message As New StringBuilder()
                                                      line = reader.ReadLine()
                                                      ' The message is every line up to a line holding a
                                                      ' single dot, headers included, which is why tests
                                                      ' look for the subject and the addresses in it.
                                                      While line <> "."
                                                          message.AppendLine(line)
                                                          line = reader.ReadLine()
                                                      End While
                                                      Messages.Add(message.ToString())
                                                  End If
                                                  ' After DATA this acknowledges the stored message;
                                                  ' otherwise it answers the command just read.
                                                  writer.WriteLine("250 ok")
                                                  line = reader.ReadLine()
                                              End While
                                              writer.WriteLine("221 bye")
                                          End Using
                                      End While
                                  Catch ex As Exception
                                      ' The listener was stopped.
                                  End Try
                              End Sub)
    End Sub

    ''' <summary>
    ''' Valid once the listener has started, which the constructor does.
    ''' </summary>
    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Takes one message per call and waits up to 10000 milliseconds for it, failing the test with
    ''' "no mail arrived" when none comes.
    ''' </summary>
    Public Function NextMessage() As String
        Dim message As String = Nothing
        Assert.True(Messages.TryTake(message, 10000), "no mail arrived")
        Return message
    End Function

    ''' <summary>
    ''' Stopping the listener makes the waiting accept throw, which the catch in the background task
    ''' absorbs and so ends the loop.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class

' People, photos, credentials, mobile credentials and visits through the hosted site (WebHost), on the SQL Server stand-in (SQLSERVER_PORT, schema loaded).
Public Class PeopleTests

    ' A search finds the user's people by name and pages through them; an AJAX search
    ' answers with the results alone, and the search page shows the last search again.
    <Fact>
    Public Sub SearchPeople_ByNameWithPaging()
        ' Each test builds its own user and sites, so totals such as "of 12 people" count only
        ' this test's rows.
        Dim site As New PeopleSite()
        ' The format "00" gives suffixes 01 to 12, so with 10 per page the second page holds 11
        ' and 12 only.
        For index As Integer = 1 To 12
            site.AddPerson($"{site.UserName}-{index:00}")
        Next
        ' Set replaces the search form's own fields or adds them when the page has none.
        Dim form As PostedForm = site.Form(site.Browser.Get("/People/Search"), "/People/Search").Set("Name", site.UserName).Set("PageSize", "10").Set("Page", "2")
        Dim page As String = form.Post().Text
        Assert.Contains("Showing 11 to 12 of 12 people", page)
        Assert.Contains($"{site.UserName}-12", page)
        Assert.DoesNotContain($"{site.UserName}-01<", page)

        ' A hand-built urlencoded body with the XMLHttpRequest header; the name UserName-0 matches
        ' suffixes 01 to 09 only, 9 people, and DESC puts 09 before 01.
        Dim results As Response = site.Browser.Send("POST", "/People/Search", Encoding.UTF8.GetBytes("Name=" & site.UserName & "-0&SortDirection=DESC"), {"Content-Type", "application/x-www-form-urlencoded", "X-Requested-With", "XMLHttpRequest"})
        Assert.DoesNotContain("<html", results.Text)
        Assert.True(results.Text.IndexOf($"{site.UserName}-09") < results.Text.IndexOf($"{site.UserName}-01"))
        ' A plain GET afterwards shows the 9 results of the AJAX search, the last one posted.
        Assert.Contains("Showing 1 to 9 of 9 people", site.Browser.Get("/People/Search").Text)
    End Sub

    ' A person is created with a type, a site and an optional field, edited, shown with
    ' their transactions, and deleted, as the database shows on each step.
    <Fact>
    Public Sub AddEditDeletePerson_WithTypeSiteOptionalFieldAndTransactions()
        Dim site As New PeopleSite()
        Dim fieldID As Guid = Guid.NewGuid()
        Dim siteFieldID As Guid = Guid.NewGuid()
        ' The first optional field has no site and the second belongs to the second site; the
        ' refresh runs inside the host so its cached field list includes both before the create
        ' form is fetched.
        site.Execute("INSERT INTO OptionalField (ID, Name) VALUES (@ID, @Name)", "@ID", fieldID, "@Name", "Badge " & site.UserName)
        site.Execute("INSERT INTO OptionalField (ID, Name, Site_ID) VALUES (@ID, 'Locker', @Site)", "@ID", siteFieldID, "@Site", site.SiteIDs(1))
        site.Browser.Site.Run(Sub() Valvivio.ApplicationSettings.CommonOptionalFields.Refresh(True))
        Dim form As PostedForm = site.Form(site.Browser.Get("/People/CreatePerson"), "/People/CreatePerson")
        ' Finds the enrollment field whose value is the second site and keeps its key up to the
        ' first "]": for example "X[1].SiteEnrollment.SiteID" becomes "X[1]", the prefix of that
        ' site's other fields.
        Dim siteIndex As String = form.Fields.First(Function(f) f.Value = site.SiteIDs(1).ToString() AndAlso f.Key.EndsWith("SiteEnrollment.SiteID")).Key.Split("]"c)(0) & "]"
        ' The field holding fieldID has a key ending ".OptionalField.ID"; dropping that and adding
        ' ".Value" names the input for that field's value.
        Dim fieldIndex As String = form.Fields.First(Function(f) f.Value = fieldID.ToString()).Key.Replace(".OptionalField.ID", "")
        Dim created As Response = form.Set("GivenName", "Bea").Set("Surname", site.UserName).Set("TypeID", PeopleSite.VisitorTypeID.ToString()).Set("Email", "bea@example.com") _
            .Set(siteIndex & ".IsEnrolledInSite", "true").Set(siteIndex & ".IntrusionUser", "7").Set(fieldIndex & ".Value", "B-17").Post()
        ' The redirect's last path segment is the new person's ID.
        Dim id As Guid = Guid.Parse(created.Location.Split("/"c).Last())
        Assert.Equal(1, site.Count("Person", "ID = @ID AND GivenName = 'Bea' AND PersonType_ID = @Type AND Email = 'bea@example.com'", "@ID", id, "@Type", PeopleSite.VisitorTypeID))
        Assert.Equal(1, site.Count("PersonSettingsBySite", "Person_ID = @ID AND Site_ID = @Site AND IntrusionUserNumber = 7", "@ID", id, "@Site", site.SiteIDs(1)))
        Assert.Equal("B-17", site.Scalar("SELECT Value FROM PersonOptionalField WHERE Person_ID = @ID AND OptionalField_ID = @Field", "@ID", id, "@Field", fieldID))

        ' An alarm row tied to the person at the second site's panel; both the details page and
        ' RefreshTransactions must show its location text.
        site.Execute("INSERT INTO Alarm (ID, Type, [DateTime], Site_ID, Panel_ID, Person_ID, TransType, Location) VALUES (NEWID(), 2, @Time, @Site, @Panel, @ID, 1, 'Door of the alarm')", "@Time", Date.UtcNow, "@Site", site.SiteIDs(1), "@Panel", site.PanelIDs(1), "@ID", id)
        Dim details As Response = site.Browser.Get("/People/Details/" & id.ToString())
        Assert.Contains("Door of the alarm", details.Text)
        Assert.Contains("Door of the alarm", site.Browser.Get("/People/RefreshTransactions?personID=" & id.ToString()).Text)
        Dim edit As PostedForm = site.Form(details, "/People/Details")
        ' The site-bound field is found by its ID value, and "OptionalField.ID" in its key is
        ' swapped for "Value" to reach its input.
        Dim edited As Response = edit.Set("Surname", site.UserName & "-edited").Set(edit.Fields.First(Function(f) f.Value = siteFieldID.ToString()).Key.Replace("OptionalField.ID", "Value"), "L-3").Post()
        Assert.Contains(site.UserName & "-edited", edited.Text)
        Assert.Equal(1, site.Count("Person", "ID = @ID AND Surname = @Surname", "@ID", id, "@Surname", site.UserName & "-edited"))
        Assert.Equal("L-3", site.Scalar("SELECT Value FROM PersonOptionalField WHERE Person_ID = @ID AND OptionalField_ID = @Field", "@ID", id, "@Field", siteFieldID))
        ' Unticking enrollment on the edited page removes every PersonSettingsBySite row of the
        ' person.
        site.Form(edited, "/People/Details").Set(siteIndex & ".IsEnrolledInSite", "false").Post()
        Assert.Equal(0, site.Count("PersonSettingsBySite", "Person_ID = @ID", "@ID", id))

        ' A plain GET, as a link or image on another page sends it, deletes nothing; the delete button posts.
        site.Browser.Get("/People/DeletePerson/" & id.ToString())
        ' After the GET the person is still not marked deleted.
        Assert.Equal(0, site.Count("Person", "ID = @ID AND Deleted = 1", "@ID", id))
        ' The delete form on the details page posts and redirects to the search page.
        Assert.EndsWith("/People/Search", site.Form(site.Browser.Get("/People/Details/" & id.ToString()), "/People/DeletePerson").Post().Location)
        Assert.Equal(1, site.Count("Person", "ID = @ID AND Deleted = 1", "@ID", id))
    End Sub

    ' A person without a given name or surname is refused with the reason, and not saved.
    <Theory>
    <InlineData("", "Doe", "A given name is required.")>
    <InlineData("Jo", "", "A surname is required.")>
    Public Sub CreatePerson_NamesRequired(givenName As String, surname As String, message As String)
        Dim site As New PeopleSite()
        Dim comment As String = "Refused " & site.UserName
        ' The expected text joins given name, surname, a space and the message: "" & "Doe" & " " &
        ' "A given name is required." gives "Doe A given name is required.". The comment is unique
        ' to this user, so Count checks that nothing was saved.
        Assert.Contains(givenName & surname & " " & message, site.Form(site.Browser.Get("/People/CreatePerson"), "/People/CreatePerson").Set("GivenName", givenName).Set("Surname", surname).Set("Comment", comment).Post().Text)
        Assert.Equal(0, site.Count("Person", "Comment = @Comment", "@Comment", comment))
    End Sub

    ' A PNG picture of the size given.
    Private Shared Function Picture(width As Integer, height As Integer) As Byte()
        ' A new Bitmap is blank; only its size matters here, encoded as PNG.
        Using bitmap As New Bitmap(width, height), stream As New MemoryStream()
            bitmap.Save(stream, Imaging.ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    ' A photo uploaded on the photos page is stored as the person's default one and served
    ' full size, within 240x320 and within 50x67; removing it leaves the default picture.
    <Fact>
    Public Sub PersonPhotos_UploadThumbnailsAndRemove()
        Dim site As New PeopleSite()
        Dim id As Guid = site.AddPerson(site.UserName)
        Dim url As String = "/People/ManagePersonPhotos/" & id.ToString()
        Dim upload As Byte() = Picture(480, 640)
        site.Form(site.Browser.Get(url), url).PostFile("Photo", "face.png", "image/png", upload)
        ' The stored bytes must equal the upload exactly, so the original is kept unchanged.
        Assert.Equal(upload, CType(ReportsSchedulesSite.Query("SELECT Image FROM PersonImage WHERE Person_ID = @p0 AND IsDefault = 1", id).Rows(0)(0), Byte()))
        ' Each tuple is an action and its largest width and height. The width must also exceed 90%
        ' of the largest: for 240 it must be over 216, for 50 over 45; the 480x640 upload keeps
        ' 3:4, so 50 wide needs about 66.7 high, within 67.
        For Each size As Tuple(Of String, Integer, Integer) In {Tuple.Create("FullSizePersonDefaultThumbnail", 480, 640), Tuple.Create("PersonDefaultThumbnail", 240, 320), Tuple.Create("SmallPersonDefaultThumbnail", 50, 67)}
            Dim image As Response = site.Browser.Get($"/People/{size.Item1}?personID={id}")
            Assert.Equal("image/Png", image.Header("Content-Type"))
            Using bitmap As New Bitmap(New MemoryStream(image.Body))
                Assert.True(bitmap.Width <= size.Item2 AndAlso bitmap.Height <= size.Item3 AndAlso bitmap.Width > size.Item2 * 0.9, $"{size.Item1}: {bitmap.Width}x{bitmap.Height}")
            End Using
        Next

        ' The person has one photo, so Scalar returns its ID.
        Dim photoID As String = site.Scalar("SELECT ID FROM PersonImage WHERE Person_ID = @ID", "@ID", id)
        site.Form(site.Browser.Get(url), url).Add("RemovedPhotoIDs", photoID).Post()
        Assert.Equal(0, site.Count("PersonImage", "Person_ID = @ID", "@ID", id))
        ' After removal the default thumbnail is served as JPEG, so it is no longer the uploaded
        ' PNG.
        Assert.Equal("image/Jpeg", site.Browser.Get($"/People/PersonDefaultThumbnail?personID={id}").Header("Content-Type"))
    End Sub

    ' A file that is not a picture is refused with its name.
    <Fact>
    Public Sub PersonPhotos_NonImageRefused()
        Dim site As New PeopleSite()
        Dim id As Guid = site.AddPerson(site.UserName)
        Dim url As String = "/People/ManagePersonPhotos/" & id.ToString()
        Assert.Contains("The uploaded file is not a valid image. (notes.txt)", site.Form(site.Browser.Get(url), url).PostFile("Photo", "notes.txt", "text/plain", Encoding.UTF8.GetBytes("hello")).Text)
        Assert.Equal(0, site.Count("PersonImage", "Person_ID = @ID", "@ID", id))
    End Sub

    ''' <summary>
    ''' The add-credential form of a card credential for the person, assigned to the first site
    ''' with its group, and the prefix of that site's fields.
    ''' </summary>
    Private Shared Function CardForm(site As PeopleSite, personID As Guid, number As String, ByRef prefix As String, Optional type As String = "CardNumber") As PostedForm
        ' The empty GUID goes as the custom card format ID. The prefix is the key of the first
        ' site's SiteID field without "SiteID", e.g. "X[0].". The group is added the way a ticked
        ' box posts it, under a name built from the form's CredentialID, which Value requires to
        ' be present.
        Dim form As PostedForm = site.Form(site.Browser.Get($"/People/AddCredential?personID={personID}&credentialType={type}&customCardFormatID={Guid.Empty}"), "/People/AddCredential")
        prefix = form.Fields.First(Function(f) f.Key.EndsWith("].SiteID") AndAlso f.Value = site.SiteIDs(0).ToString()).Key.Replace("SiteID", "")
        Return form.Set("BatchCardNumber", number).Set(prefix & "IsAssignedToSite", "true").Add($"AssignedGroups_{form.Value("CredentialID")}_{site.SiteIDs(0)}", site.GroupIDs(0).ToString())
    End Function

    ' A card credential is added with a site, a group and temporary access, which queues its
    ' card for the site's panel; it is edited, and deleted, which queues its removal.
    <Fact>
    Public Sub Credentials_AddEditDelete_QueueCardPackages()
        Dim site As New PeopleSite()
        Dim id As Guid = site.AddPerson(site.UserName)
        ' The absolute hash, mod 90000000, plus 10000000 always has eight digits, from 10000000 to
        ' 99999999, and varies with each user's GUID.
        Dim number As String = CStr(Math.Abs(site.UserID.GetHashCode()) Mod 90000000 + 10000000)
        Dim prefix As String = Nothing
        Dim saved As Response = CardForm(site, id, number, prefix).Set(prefix & "IsTemporary", "true").Set(prefix & "ValidToDate", "12/31/2030").Post()
        Assert.Equal("/People/Details/" & id.ToString(), saved.Location)
        Dim credentialID As String = site.Scalar("SELECT c.ID FROM Credential c INNER JOIN PersonCredentials pc ON pc.Credential_ID = c.ID WHERE pc.Person_ID = @ID AND c.Number = @Number", "@ID", id, "@Number", number)
        Assert.Equal(1, site.Count("CredentialSettingsBySite", "Credential_ID = @ID AND Site_ID = @Site AND IsTemporary = 1 AND ValidTo = @ValidTo AND Deleted = 0", "@ID", credentialID, "@Site", site.SiteIDs(0), "@ValidTo", New Date(2030, 12, 31)))
        Assert.Equal(1, site.Count("CredentialSiteGroups", "Credential_ID = @ID AND Group_ID = @Group", "@ID", credentialID, "@Group", site.GroupIDs(0)))
        ' Saving queues one package row for the first site's panel, with the credential's ID in
        ' MemoryLocation.
        Assert.Equal(1, site.Count("ServerPackage", "Panel_ID = @Panel AND RequestedAction = 49 AND Package = 'N' AND MemoryLocation = @ID", "@Panel", site.PanelIDs(0), "@ID", credentialID))
        ' The person's details page must link the credential with its number as the link text.
        Assert.Contains($"credentialID={credentialID}"">{number}</a>", site.Browser.Get(saved.Location).Text)

        Dim details As Response = site.Browser.Get($"/People/CredentialDetails?personID={id}&credentialID={credentialID}")
        Assert.Contains("12/31/2030", details.Text)
        site.Form(details, "/People/CredentialDetails").Set("Description", "Front desk card").Post()
        Assert.Equal("Front desk card", site.Scalar("SELECT Description FROM Credential WHERE ID = @ID", "@ID", credentialID))

        ' The delete-credential form on the person's details page redirects back to the same
        ' details page.
        Assert.Equal("/People/Details/" & id.ToString(), site.Form(site.Browser.Get("/People/Details/" & id.ToString()), "/People/DeleteCredential").Post().Location)
        Assert.Equal(1, site.Count("Credential", "ID = @ID AND Deleted = 1", "@ID", credentialID))
        ' Deleting queues a package of kind 'D' for the same panel and credential.
        Assert.Equal(1, site.Count("ServerPackage", "Panel_ID = @Panel AND Package = 'D' AND MemoryLocation = @ID", "@Panel", site.PanelIDs(0), "@ID", credentialID))
    End Sub

    ' Copying the first site's settings to the second gives it the group of the same number.
    <Fact>
    Public Sub Credentials_CopySiteSettingsToAnotherSite()
        Dim site As New PeopleSite()
        Dim id As Guid = site.AddPerson(site.UserName)
        Dim prefix As String = Nothing
        ' Settings of the first site are copied to the second with OverwriteAll; the same fields
        ' are posted to the copy action instead of the form's own.
        Dim form As PostedForm = CardForm(site, id, "555", prefix).Set("CredentialSiteSettingsToCopySiteID", site.SiteIDs(0).ToString()).Set("GroupPasteBehaviour", "OverwriteAll").Add("CopyCredentailSiteSettingsToSiteIDs", site.SiteIDs(1).ToString())
        Dim copied As String = form.Post("/People/CopyCredentialSiteSettings").Text
        ' Assert.Matches reads the text as a pattern; the GUIDs hold only hex digits and hyphens,
        ' so they match literally.
        Assert.Matches($"name=""AssignedGroups_{form.Value("CredentialID")}_{site.SiteIDs(1)}"" value=""{site.GroupIDs(1)}"" checked", copied)
    End Sub

    ' A card number another credential has, a temporary range that ends before it starts, or
    ' an empty number on a one-field form (its message named by the credential's type) is refused
    ' and nothing is saved.
    <Theory>
    <InlineData("CardNumber", "in use", "12/31/2030", "This card number is already in use.")>
    <InlineData("CardNumber", "new", "01/01/2000", "The start date must be before the end date.")>
    <InlineData("PermitCard", "", "12/31/2030", "PermitCard A card number is required.")>
    Public Sub Credentials_InvalidRefused(type As String, card As String, validTo As String, message As String)
        Dim site As New PeopleSite()
        ' A number beginning with 9 and differing per user, or empty for the PermitCard case; for
        ' "in use" another credential already holds the number before the person is added.
        Dim number As String = If(card = "", "", "9" & CStr(Math.Abs(site.UserID.GetHashCode()) Mod 9000000))
        If card = "in use" Then site.Execute("INSERT INTO Credential (ID, Number) VALUES (NEWID(), @Number)", "@Number", number)
        Dim id As Guid = site.AddPerson(site.UserName)
        Dim prefix As String = Nothing
        ' Every case posts a temporary range starting at the same day; the "new" case ends it
        ' earlier, the third posts no number under the PermitCard type.
        Dim page As String = CardForm(site, id, number, prefix, type).Set(prefix & "IsTemporary", "true").Set(prefix & "ValidFromDate", "06/01/2026").Set(prefix & "ValidToDate", validTo).Post().Text
        Assert.Contains(message, page)
        ' The page must also not show the namespace prefix that the server's own type names carry.
        Assert.DoesNotContain("Valvivio.", page)
        Assert.Equal(0, site.Count("PersonCredentials", "Person_ID = @ID", "@ID", id))
    End Sub

    ''' <summary>
    ''' Runs the steps with the mail settings pointed at a sink (and the mobile credential key
    ''' set), then sets them back; gives the mail the steps sent.
    ''' </summary>
    Private Shared Function MailSent(site As PeopleSite, steps As Action) As String
        ' The sink exists only for this call. The settings point mail at its port and set the
        ' mobile key; Finally restores them even when a step or the wait fails, and waiting for
        ' the mail happens before the restore.
        Using sink As New MailSink()
            site.Execute("UPDATE ApplicationSettings SET SMTPServer = '127.0.0.1', SMTPPort = @Port, SMTPFromAddress = 'aurora@example.com', MobileBLERSAKey = 'key'", "@Port", sink.Port)
            Try
                steps()
                Return sink.NextMessage()
            Finally
                site.Execute("UPDATE ApplicationSettings SET SMTPServer = NULL, SMTPPort = 25, SMTPFromAddress = NULL, MobileBLERSAKey = NULL")
            End Try
        End Using
    End Function

    ' Without the mobile credential key the page sends back; with it, an uploaded file it
    ' cannot read is refused, one it can read offers its credentials (one in use, disabled), the
    ' picked one is saved with its registration key, and its key is shown and e-mailed to its owner.
    <Fact>
    Public Sub MobileCredentials_UploadPickSaveViewAndEmailKey()
        Dim site As New PeopleSite()
        Dim id As Guid = site.AddPerson(site.UserName, email:="owner@example.com")
        Dim url As String = $"/People/AddMobileCredential?personID={id}&credentialType=MobileBLE&credentialNumber="
        ' Without the key, the page redirects and the message is in the Location.
        Assert.Contains("Mobile credentials are not configured.", site.Browser.Get(url).Location)
        ' The file offers a credential already stored and a new one (batch-number; stored with a leading ".").
        Dim number As String = CStr(Math.Abs(site.UserID.GetHashCode()) Mod 90000 + 10000), inUse As String = "7-" & number, picked As String = "8-" & number
        Dim credentialID As Guid = Guid.NewGuid()
        site.Execute("INSERT INTO Credential (ID, Number, Type, RegistrationKey) VALUES (@ID, @Number, 12, 'RK-4711')", "@ID", credentialID, "@Number", "." & inUse)
        site.Execute("INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES (@Person, @ID)", "@Person", id, "@ID", credentialID)
        Dim mail As String = MailSent(site, Sub()
            ' Three arbitrary bytes are not a readable file.
            Dim refused As String = site.Form(site.Browser.Get(url), "/People/AddMobileCredential").PostFile("File", "phone.kbmc", "application/octet-stream", {1, 2, 3}).Text
            Assert.Contains("The mobile credential file could not be read.", refused)
            ' The readable file holds one line per credential, number and key separated by a
            ' comma.
            Dim offered As Response = site.Form(site.Browser.Get(url), "/People/AddMobileCredential").PostFile("File", "phone.kbmc", "application/octet-stream", Encoding.UTF8.GetBytes($"{inUse},RK-4711{vbCrLf}{picked},RK-0815{vbCrLf}"))
            Assert.Contains($"value=""{inUse}"" disabled", offered.Text)
            ' Posted as a browser posts the form again, the file input left empty; then saved as other credentials are.
            Dim chosen As Response = site.Form(offered, "/People/AddMobileCredential").Set("CredentialNumber", picked).Add("ProceedWithAddMobileCredential", "true").PostFile("File", "", "application/octet-stream", {})
            Assert.Equal("/People/Details/" & id.ToString(), site.Form(site.Browser.Get(chosen.Location), "/People/AddCredential").Post().Location)
            Dim savedID As String = site.Scalar("SELECT ID FROM Credential WHERE Number = @Number AND Type = 12 AND RegistrationKey = 'RK-0815'", "@Number", "." & picked)
            Dim ajax As String() = {"X-Requested-With", "XMLHttpRequest"}
            Assert.Contains("<strong>RK-0815</strong>", site.Browser.Get($"/People/ViewMobileCredentialKey?personID={id}&credentialID={savedID}", ajax).Text)
            ' The key mail is sent for the pre-stored credential, which is why the mail holds
            ' RK-4711 and the owner's address.
            Assert.Contains("The e-mail has been sent.", site.Browser.Get($"/People/SendMobileCredentialKey?personID={id}&credentialID={credentialID}", ajax).Text)
        End Sub)
        Assert.Contains("owner@example.com", mail)
        Assert.Contains("RK-4711", mail)
    End Sub

    ' A visit is scheduled with an attendee found by the attendee search, listed, and set to
    ' arrived, which e-mails its host.
    <Fact>
    Public Sub Visits_ScheduleWithAttendeeThenArrivalMailsHost()
        Dim site As New PeopleSite()
        Dim hostID As Guid = site.AddPerson(site.UserName, email:="host@example.com")
        Dim attendeeID As Guid = site.AddPerson(site.UserName & "-guest", PeopleSite.VisitorTypeID)
        Dim add As String = "/People/AddVisit?personID=" & hostID.ToString()
        Dim found As Response = site.Form(site.Browser.Get(add), "/People/AddVisit").Set("Name", site.UserName & "-guest").Post()
        Assert.Contains($"value=""{attendeeID}""", found.Text)
        ' A visit from 10:15 to 16:45 today (hour and minute selects of each bound).
        Dim arrival As Date = Date.Today.Add(New TimeSpan(10, 15, 0)), departure As Date = Date.Today.Add(New TimeSpan(16, 45, 0))
        Dim visit As PostedForm = site.Form(found, "/People/AddVisit")
        ' The time selects post two fields of one name; both are removed and then added hour
        ' first, minute second, because Set would change only the first.
        visit.Fields.RemoveAll(Function(f) f.Key = "ArrivalTime" OrElse f.Key = "DepartureTime")
        ' Dates are written month first with the invariant culture, whatever the machine's
        ' culture.
        Dim today As String = Date.Today.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        Dim saved As Response = visit.Set("ArrivalDate", today).Add("ArrivalTime", "10").Add("ArrivalTime", "15").Set("DepartureDate", today).Add("DepartureTime", "16").Add("DepartureTime", "45") _
            .Add("AttendeeIDs", attendeeID.ToString()).Add("PerformSave", "true").Post()
        Assert.Equal($"/People/Details/{hostID}?selectedTab=#visit-tab", saved.Location)
        ' The visit is found by its exact arrival time and status 0, so a shifted time fails here.
        Dim visitID As String = site.Scalar("SELECT ID FROM Visit WHERE Owner_ID = @ID AND Arrival = @Arrival AND Status = 0", "@ID", hostID, "@Arrival", arrival)
        Assert.Equal(1, site.Count("VisitAttendees", "Visit_ID = @ID AND Person_ID = @Person", "@ID", visitID, "@Person", attendeeID))
        Assert.Contains("<li>Ann " & site.UserName & "-guest</li>", site.Browser.Get($"/People/ViewAttendeesList?personID={hostID}&visitID={visitID}").Text)

        ' Set to arrived on its details page as served, the visit keeps its times.
        Dim details As String = $"/People/VisitDetails?personID={hostID}&visitID={visitID}"
        ' Status 1 with PerformSave marks arrival, which sends the host's mail inside MailSent.
        Dim mail As String = MailSent(site, Sub() site.Form(site.Browser.Get(details), "/People/VisitDetails").Set("StatusValue", "1").Add("PerformSave", "true").Post())
        Assert.Equal(1, site.Count("Visit", "ID = @ID AND Status = 1 AND Arrival = @Arrival AND Departure = @Departure", "@ID", visitID, "@Arrival", arrival, "@Departure", departure))
        Assert.Contains("10:15", mail)
        Assert.Contains("host@example.com", mail)
        Assert.Contains("Subject: Visit Arrived", mail)
    End Sub

    ' A departure before the arrival, or one that is not a date, is refused and the visit is not
    ' saved.
    <Fact>
    Public Sub Visits_DepartureBeforeArrivalOrUnreadableRefused()
        Dim site As New PeopleSite()
        Dim hostID As Guid = site.AddPerson(site.UserName)
        Dim add As String = "/People/AddVisit?personID=" & hostID.ToString()
        ' A departure date one day before the arrival date.
        Dim page As String = site.Form(site.Browser.Get(add), "/People/AddVisit").Set("ArrivalDate", "06/02/2026").Set("DepartureDate", "06/01/2026").Add("PerformSave", "true").Post().Text
        Assert.Contains("The start date must be before the end date.", page)
        ' Read month first, the departure has month 31 and is not a date.
        page = site.Form(site.Browser.Get(add), "/People/AddVisit").Set("ArrivalDate", "06/01/2026").Set("DepartureDate", "31/12/2026").Add("PerformSave", "true").Post().Text
        Assert.Contains("is not a valid date.", page)
        Assert.Equal(0, site.Count("Visit", "Owner_ID = @ID", "@ID", hostID))
    End Sub

    ' A user limited to visitors may delete a visitor but not an employee.
    <Theory>
    <InlineData("7d1b3a52-0c4e-4b8e-9f61-3c2a9e5b0a01", False)>
    <InlineData("7d1b3a52-0c4e-4b8e-9f61-3c2a9e5b0a02", True)>
    Public Sub VisitorsOnlyUser_DeletesVisitorsOnly(typeID As String, deleted As Boolean)
        ' Only viewing, deleting and the visitors-only role; the first InlineData is the employee
        ' type, the second the visitor type.
        Dim site As New PeopleSite("View-People", "Delete-People", "EditVisitorsOnly")
        Dim id As Guid = site.AddPerson(site.UserName, Guid.Parse(typeID))
        Dim location As String = site.Form(site.Browser.Get("/People/Details/" & id.ToString()), "/People/DeletePerson").Post().Location
        ' A refused delete redirects with the permission message in its Location.
        Assert.Equal(deleted, Not location.Contains("You do not have permission to use this feature."))
        Assert.Equal(If(deleted, 1, 0), site.Count("Person", "ID = @ID AND Deleted = 1", "@ID", id))
    End Sub
End Class
