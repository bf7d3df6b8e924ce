''' <summary>
''' A transaction reported by a device (an Alarm row written by the comms service).
''' </summary>
Public Class Transaction
    Inherits Base

    ''' <summary>
    ''' Read from the Alarm column DateTime; RunReport treats it as UTC and converts it to the
    ''' report's time zone for display.
    ''' </summary>
    Public Property [Date] As Date
    ''' <summary>
    ''' The TransType number; RunReport shows it by its name in Enums.TransactionType and filters on
    ''' it.
    ''' </summary>
    Public Property Type As Integer
    Public Property Site_ID As Guid
    Public Property Panel_ID As Guid
    ''' <summary>
    ''' Not an Alarm column. It is the ID the COALESCE in SelectTransactions finds: a door first,
    ''' then a floor, then an E-Plex lock.
    ''' </summary>
    Public Property Device_ID As Guid
    Public Property Person_ID As Guid
    Public Property Credential_ID As Guid
    ''' <summary>
    ''' Read from the Alarm column Credential_Number.
    ''' </summary>
    Public Property CredentialNumber As String
    Public Property GivenName As String
    Public Property Surname As String
    Public Property Location As String

    ''' <summary>
    ''' Alarm rows with the door or floor they concern (found by panel and device number), or the
    ''' E-Plex lock (its ID in AccessType_ID).
    ''' </summary>
    Private Const SelectTransactions As String =
        "SELECT a.*, COALESCE(" &
        "(SELECT TOP 1 d.ID FROM Door d WHERE d.Panel_ID = a.Panel_ID AND d.Number = a.Device_Number), " &
        "(SELECT TOP 1 f.ID FROM ECU e INNER JOIN BankFloors bf ON bf.Bank_ID = e.Bank_ID INNER JOIN [Floor] f ON f.ID = bf.Floor_ID WHERE e.Panel_ID = a.Panel_ID AND f.Number = a.Device_Number), " &
        "(SELECT TOP 1 l.ID FROM EPlexDoor l WHERE l.ID = a.AccessType_ID)" &
        ") AS Device_ID FROM Alarm a "

    ''' <summary>
    ''' Maps one row of SelectTransactions to a Transaction. Its Device_ID is the computed column,
    ''' and IsNew is False because the row already exists.
    ''' </summary>
    Friend Shared Function FromRow(row As DataRow) As Transaction
        Return New Transaction() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Date = DAL.Field(Of Date)(row, "DateTime"), .Type = DAL.Field(Of Integer)(row, "TransType"),
                                       .Site_ID = DAL.Field(Of Guid)(row, "Site_ID"), .Panel_ID = DAL.Field(Of Guid)(row, "Panel_ID"), .Device_ID = DAL.Field(Of Guid)(row, "Device_ID"),
                                       .Person_ID = DAL.Field(Of Guid)(row, "Person_ID"), .Credential_ID = DAL.Field(Of Guid)(row, "Credential_ID"),
                                       .CredentialNumber = DAL.Field(Of String)(row, "Credential_Number"), .GivenName = DAL.Field(Of String)(row, "GivenName"),
                                       .Surname = DAL.Field(Of String)(row, "Surname"), .Location = DAL.Field(Of String)(row, "Location"), .IsNew = False}
    End Function

    Public Shared Function RetrieveTransaction(id As Guid) As Transaction
        ' SelectTransactions ends in "FROM Alarm a ", so the WHERE clause follows it directly.
        Dim table As DataTable = DAL.FillDataTable(SelectTransactions & "WHERE a.ID = @ID", "@ID", id)
        ' An unknown ID gives Nothing, not an exception.
        If table.Rows.Count = 0 Then Return Nothing
        Return FromRow(table.Rows(0))
    End Function

    Friend Shared Function Retrieve(where As String, ParamArray parameters As Object()) As List(Of Transaction)
        Return (From row As DataRow In DAL.FillDataTable(SelectTransactions & where, parameters).Rows Select FromRow(row)).ToList()
    End Function
End Class

''' <summary>
''' Transactions of one person, newest first; the Shared members read a site's transactions.
''' </summary>
Public Class TransactionList
    Inherits List(Of Transaction)
    Implements IDisposable

    Public Sub New(person As Person)
        ' A person not yet saved can have no Alarm rows, so the list stays empty and no query
        ' runs.
        If person.IsNew Then Return
        AddRange(Transaction.Retrieve("WHERE a.Person_ID = @Person_ID ORDER BY a.DateTime DESC", "@Person_ID", person.ID))
    End Sub

    Public Shared Function RetrieveNewestSiteTransactionTime(siteID As Guid) As Date
        ' MAX over a site without transactions gives an SQL NULL.
        Dim newest As Object = DAL.ExecuteScalar("SELECT MAX(DateTime) FROM Alarm WHERE Site_ID = @Site_ID", "@Site_ID", siteID)
        ' When the scalar comes back as Nothing, Date.MinValue is returned as the answer for "no
        ' transaction".
        If newest Is Nothing Then Return Date.MinValue
        Return CDate(newest)
    End Function

    Public Shared Function RetrieveSiteTransactions(siteID As Guid, fromTime As Date, toTime As Date) As IEnumerable(Of Transaction)
        ' Both bounds are inclusive. They are compared with the stored times as given, with no
        ' time-zone conversion here, and the result is newest first.
        Return Transaction.Retrieve("WHERE a.Site_ID = @Site_ID AND a.DateTime >= @From AND a.DateTime <= @To ORDER BY a.DateTime DESC", "@Site_ID", siteID, "@From", fromTime, "@To", toTime)
    End Function

    ''' <summary>
    ''' Disposing only empties the list; it holds nothing else to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
    End Sub
End Class

''' <summary>
''' One filter of a transaction report: a device, site, person ... by ID, or a transaction type.
''' </summary>
Public Class TransactionReportFilter
    ''' <summary>
    ''' The ID of the site, device, person or optional field filtered on. Filters made by
    ''' Create(type As TransactionType) leave it at Guid.Empty.
    ''' </summary>
    Public Property Filter_ID As Guid
    Public Property FilterType As Enums.ReportFilterType
    ''' <summary>
    ''' Set only for filters of type TransactionType; RunReport skips filters where it has no value.
    ''' </summary>
    Public Property TransactionType As Enums.TransactionType?
End Class

Public Class TransactionReportFilterList
    Inherits List(Of TransactionReportFilter)

    ''' <summary>
    ''' Adds the filter to this list and returns it, so the caller can set more on it.
    ''' </summary>
    Public Function Create(id As Guid, type As Enums.ReportFilterType) As TransactionReportFilter
        Dim filter As New TransactionReportFilter() With {.Filter_ID = id, .FilterType = type}
        Add(filter)
        Return filter
    End Function

    ''' <summary>
    ''' Filter_ID stays Guid.Empty here; only the type matters for these filters.
    ''' </summary>
    Public Function Create(type As Enums.TransactionType) As TransactionReportFilter
        Dim filter As New TransactionReportFilter() With {.FilterType = Enums.ReportFilterType.TransactionType, .TransactionType = type}
        Add(filter)
        Return filter
    End Function
End Class

''' <summary>
''' The transaction report: filters, date range and output (screen, PDF, CSV).
''' </summary>
Public Class TransactionReport
    Public ReadOnly Property SiteFilters As New TransactionReportFilterList()
    Public ReadOnly Property DeviceFilters As New TransactionReportFilterList()
    Public ReadOnly Property PeopleFilters As New TransactionReportFilterList()
    Public ReadOnly Property ScheduleFilters As New TransactionReportFilterList()
    Public ReadOnly Property TransactionFilters As New TransactionReportFilterList()
    ''' <summary>
    ''' Each entry's Filter_ID is a common optional field's ID. Each match in
    ''' ApplicationSettings.CommonOptionalFields becomes a report column.
    ''' </summary>
    Public ReadOnly Property IncludedCommonOptionalFields As New TransactionReportFilterList()
    ''' <summary>
    ''' When True, TransactionFilters are ignored and every transaction type passes.
    ''' </summary>
    Public Property AllTransactions As Boolean
    ''' <summary>
    ''' Today and NumberOfDays are counted from the regional zone's today. Any other value takes
    ''' FromDate and ToDate as they stand.
    ''' </summary>
    Public Property DateSettings As Enums.DateSettings
    ''' <summary>
    ''' Also gives the start time of day when SelectedTimeOnly is set, just as ToDate gives the end
    ''' time.
    ''' </summary>
    Public Property FromDate As Date
    Public Property ToDate As Date
    ''' <summary>
    ''' Days ending today, inclusive: 1 means today only. Validate rejects values below 1 when this
    ''' setting is used.
    ''' </summary>
    Public Property NumberOfDays As Integer
    Public Property SelectedTimeOnly As Boolean
    ''' <summary>
    ''' Nothing means the server's local time zone (see ReportTimeZone).
    ''' </summary>
    Public Property RegionalTimeZone As TimeZoneInfo
    Public Property IncludeReportSettings As Boolean
    Public Property IncludeSite As Boolean
    Public Property IncludePanel As Boolean
    Public Property IncludePerson As Boolean
    Public Property IncludeCredential As Boolean

    ''' <summary>
    ''' The period the report covers, as shown above it.
    ''' </summary>
    Public ReadOnly Property ReportSettings As String
        Get
            ' Both ends are wall-clock times of the report's zone. The "g" format shows them in
            ' the current culture's short date and time.
            Dim period As Tuple(Of Date, Date) = ReportPeriod()
            Return $"{period.Item1:g} - {period.Item2:g}"
        End Get
    End Property

    ''' <summary>
    ''' The devices of the sites a report can filter on, one table each: Panel, AuxiliaryOutput,
    ''' Door, DoorReaders, Input, IOCB, Floor, Partition, Zone, Area and Schedule.
    ''' </summary>
    Public Shared Function GetDevices(siteIDs As List(Of Guid)) As DataSet
        Dim devices As New DataSet()
        ' One parameter per site, named @Site0, @Site1 and so on, so the IDs never enter the SQL
        ' text.
        Dim siteList As String = String.Join(", ", siteIDs.Select(Function(id, index) $"@Site{index}"))
        ' With no sites the filter reads "IN (NULL)", which matches no row. Every table then comes
        ' back empty, but with its columns.
        If siteIDs.Count = 0 Then siteList = "NULL"
        ' Flattened to name, value, name, value: the form DAL.FillDataTable takes.
        Dim parameters As Object() = siteIDs.SelectMany(Function(id, index) New Object() {$"@Site{index}", id}).ToArray()
        Dim panelFilter As String = $"p.Site_ID IN ({siteList}) AND p.Deleted = 0"
        Dim queries As New Dictionary(Of String, String) From {
            {"Panel", $"SELECT p.ID, p.Name, p.Site_ID FROM Panel p WHERE {panelFilter} ORDER BY p.Name"},
            {"AuxiliaryOutput", $"SELECT o.ID, o.Name, o.Panel_ID FROM AuxiliaryOutput o INNER JOIN Panel p ON p.ID = o.Panel_ID WHERE {panelFilter} ORDER BY o.Name"},
            {"Door", $"SELECT d.ID, d.Name, d.Panel_ID FROM Door d INNER JOIN Panel p ON p.ID = d.Panel_ID WHERE {panelFilter} ORDER BY d.Name"},
            {"DoorReaders", $"SELECT dr.Door_ID, dr.Reader_ID FROM DoorReaders dr INNER JOIN Door d ON d.ID = dr.Door_ID INNER JOIN Panel p ON p.ID = d.Panel_ID WHERE {panelFilter}"},
            {"Input", $"SELECT i.ID, i.Name, i.Panel_ID FROM Input i INNER JOIN Panel p ON p.ID = i.Panel_ID WHERE {panelFilter} ORDER BY i.Name"},
            {"IOCB", $"SELECT c.ID, c.Name, c.Type, c.Panel_ID FROM IOCB c INNER JOIN Panel p ON p.ID = c.Panel_ID WHERE {panelFilter} ORDER BY c.Name"},
            {"Floor", $"SELECT f.ID, f.Name, b.Site_ID FROM [Floor] f INNER JOIN BankFloors bf ON bf.Floor_ID = f.ID INNER JOIN Bank b ON b.ID = bf.Bank_ID WHERE b.Site_ID IN ({siteList}) AND b.Deleted = 0 ORDER BY f.Number"},
            {"Schedule", $"SELECT t.ID, t.Name, st.Site_ID FROM [TimeZone] t INNER JOIN SiteTimeZones st ON st.TimeZone_ID = t.ID WHERE st.Site_ID IN ({siteList}) AND t.Deleted = 0 ORDER BY t.Name"}}
        ' Every query gets the same parameters. Each table is named after its key, so callers find
        ' it by name, not by position.
        For Each query As KeyValuePair(Of String, String) In queries
            Dim table As DataTable = DAL.FillDataTable(query.Value, parameters)
            table.TableName = query.Key
            devices.Tables.Add(table)
        Next
        ' Intrusion partitions, zones and areas are not tied to a site in the schema.
        For Each name As String In {"Partition", "Zone", "Area"}
            ' Built by hand with only ID and Name, so every table the summary lists is present,
            ' even when it is empty.
            Dim table As New DataTable(name)
            table.Columns.Add("ID", GetType(Guid))
            table.Columns.Add("Name", GetType(String))
            devices.Tables.Add(table)
        Next
        Return devices
    End Function

    ''' <summary>
    ''' Adds to the caller's list rather than throwing. Each error names the properties it concerns,
    ''' so a form can mark them.
    ''' </summary>
    Public Sub Validate(errors As List(Of ValvivioValidationError))
        If DateSettings = Enums.DateSettings.DateRange AndAlso ToDate < FromDate Then errors.Add(New ValvivioValidationError(Me, Utils.GetResource("DateRangeInvalid"), NameOf(FromDate), NameOf(ToDate)))
        If DateSettings = Enums.DateSettings.NumberOfDays AndAlso NumberOfDays < 1 Then errors.Add(New ValvivioValidationError(Me, Utils.GetResource("NumberOfDaysInvalid"), NameOf(NumberOfDays)))
    End Sub

    Private ReadOnly Property ReportTimeZone As TimeZoneInfo
        Get
            ' Used both to find the zone's today and to convert between wall-clock time and the
            ' UTC the Alarm rows hold.
            Return If(RegionalTimeZone, TimeZoneInfo.Local)
        End Get
    End Property

    ''' <summary>
    ''' The first and last moment the report covers, from the date settings, as wall-clock times
    ''' of the regional time zone (today is the zone's today), to the second.
    ''' </summary>
    Private Function ReportPeriod() As Tuple(Of Date, Date)
        ' Today is taken in the report zone, not on the server. At 20:00 UTC, a zone at UTC+10 is
        ' already on the next day.
        Dim zoneToday As Date = TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, ReportTimeZone).Date
        Select Case DateSettings
            ' Midnight to 23:59:59 of the zone's today; RunReport adds the last second back when
            ' it sets the upper bound.
            Case Enums.DateSettings.Today : Return Tuple.Create(zoneToday, zoneToday.AddDays(1).AddSeconds(-1))
            ' With NumberOfDays = 3, the period runs from midnight two days before today to today
            ' 23:59:59. Zero or negative values clamp to today only.
            Case Enums.DateSettings.NumberOfDays : Return Tuple.Create(zoneToday.AddDays(-Math.Max(NumberOfDays - 1, 0)), zoneToday.AddDays(1).AddSeconds(-1))
            Case Else : Return Tuple.Create(FromDate, ToDate)
        End Select
    End Function

    ''' <summary>
    ''' A wall-clock time of the regional time zone as UTC, the time the comms service stores.
    ''' </summary>
    Private Function ToUtc(regionalTime As Date) As Date
        ' Kind is set to Unspecified because ConvertTimeToUtc throws on a Local- or Utc-kind time
        ' paired with a different source zone.
        Return TimeZoneInfo.ConvertTimeToUtc(Date.SpecifyKind(regionalTime, DateTimeKind.Unspecified), ReportTimeZone)
    End Function

    ''' <summary>
    ''' The transactions that pass the filters, newest first, in a table "Transactions" with the
    ''' columns the Include settings ask for (and one per included optional field).
    ''' </summary>
    Public Function RunReport(format As Enums.ReportFormat, includeHeader As Boolean, includeFooter As Boolean) As DataSet
        Dim period As Tuple(Of Date, Date) = ReportPeriod()
        Dim where As New Text.StringBuilder("WHERE a.DateTime >= @From AND a.DateTime < @To")
        ' The upper bound is one second past the period's end and is exclusive, so fractions of
        ' the last second still count. For Today at UTC+2 on day D, this gives D-1 22:00 UTC ≤
        ' time < D 22:00 UTC.
        Dim parameters As New List(Of Object) From {"@From", ToUtc(period.Item1), "@To", ToUtc(period.Item2).AddSeconds(1)}
        ' Site filters with an empty ID add no condition. AppendInFilter adds nothing for an empty
        ' list, so no site filters means all sites.
        AppendInFilter(where, parameters, "a.Site_ID", SiteFilters.Where(Function(f) f.Filter_ID <> Guid.Empty).Select(Function(f) f.Filter_ID))
        AppendInFilter(where, parameters, "a.Person_ID", PeopleFilters.Select(Function(f) f.Filter_ID))
        ' With no type filters the list is empty and no condition is added, so all types pass even
        ' when AllTransactions is False.
        If Not AllTransactions Then AppendInFilter(where, parameters, "a.TransType", TransactionFilters.Where(Function(f) f.TransactionType.HasValue).Select(Function(f) CInt(f.TransactionType.Value)))
        ' Panel filters match a transaction's Panel_ID. All other device filters match the
        ' Device_ID that SelectTransactions resolves.
        Dim panelIDs As List(Of Guid) = DeviceFilters.Where(Function(f) f.FilterType = Enums.ReportFilterType.Panel).Select(Function(f) f.Filter_ID).ToList()
        Dim deviceIDs As List(Of Guid) = DeviceFilters.Where(Function(f) f.FilterType <> Enums.ReportFilterType.Panel).Select(Function(f) f.Filter_ID).ToList()

        ' The SQL holds only the period, site, person and type conditions; device conditions are
        ' applied in memory below.
        Dim transactions As IEnumerable(Of Transaction) = Transaction.Retrieve(where.ToString() & " ORDER BY a.DateTime DESC", parameters.ToArray())
        ' The Where is deferred: it runs while the rows are built at the loop below. A transaction
        ' passes if its panel or its device is listed.
        If panelIDs.Count > 0 OrElse deviceIDs.Count > 0 Then transactions = transactions.Where(Function(t) panelIDs.Contains(t.Panel_ID) OrElse deviceIDs.Contains(t.Device_ID))

        ' Date, Transaction and Location are always present, in that order; the Include settings
        ' add columns after them.
        Dim table As New DataTable("Transactions")
        table.Columns.Add("Date", GetType(Date))
        table.Columns.Add("Transaction", GetType(String))
        table.Columns.Add("Location", GetType(String))
        If IncludeSite Then table.Columns.Add("Site", GetType(String))
        If IncludePanel Then table.Columns.Add("Panel", GetType(String))
        If IncludePerson Then table.Columns.Add("Person", GetType(String))
        If IncludeCredential Then table.Columns.Add("Credential", GetType(String))
        ' The columns follow the order of ApplicationSettings.CommonOptionalFields, not the order
        ' of the filters.
        Dim optionalFields As List(Of OptionalField) = ApplicationSettings.CommonOptionalFields.Where(Function(f) IncludedCommonOptionalFields.Any(Function(i) i.Filter_ID = f.ID)).ToList()
        For Each field As OptionalField In optionalFields
            ' Column names must be unique in a DataTable. Two included fields with one name, or a
            ' field named like a fixed column, make Add throw.
            table.Columns.Add(field.Name, GetType(String))
        Next

        ' All sites and panels are read, so a name is found for any ID a transaction carries.
        Dim siteNames As Dictionary(Of Guid, String) = NameLookup("SELECT ID, Name FROM Site")
        Dim panelNames As Dictionary(Of Guid, String) = NameLookup("SELECT ID, Name FROM Panel")
        ' The optional values of the report's people, read once rather than per transaction.
        Dim optionalValues As ILookup(Of Guid, DataRow) = If(optionalFields.Count = 0, Nothing,
            DAL.FillDataTable($"SELECT Person_ID, OptionalField_ID, Value FROM PersonOptionalField WHERE Person_ID IN (SELECT a.Person_ID FROM Alarm a {where})", parameters.ToArray()).
            Rows.Cast(Of DataRow)().ToLookup(Function(r) DAL.Field(Of Guid)(r, "Person_ID")))
        ' The device filter runs as each transaction is read here.
        For Each item As Transaction In transactions
            Dim row As DataRow = table.NewRow()
            ' Stored times are marked UTC and then shown as wall-clock time of the report zone.
            row("Date") = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(item.Date, DateTimeKind.Utc), ReportTimeZone)
            row("Transaction") = [Enum].GetName(GetType(Enums.TransactionType), item.Type)
            row("Location") = item.Location
            ' An ID missing from the lookup shows as an empty cell.
            If IncludeSite Then row("Site") = If(siteNames.ContainsKey(item.Site_ID), siteNames(item.Site_ID), "")
            If IncludePanel Then row("Panel") = If(panelNames.ContainsKey(item.Panel_ID), panelNames(item.Panel_ID), "")
            ' Trim removes the joining space when either name is empty.
            If IncludePerson Then row("Person") = $"{item.GivenName} {item.Surname}".Trim()
            If IncludeCredential Then row("Credential") = item.CredentialNumber
            ' Transactions whose Person_ID is Guid.Empty get no optional values; the lookup is
            ' also Nothing when no field is included.
            If optionalFields.Count > 0 AndAlso item.Person_ID <> Guid.Empty Then
                For Each value As DataRow In optionalValues(item.Person_ID)
                    Dim field As OptionalField = optionalFields.FirstOrDefault(Function(f) f.ID = DAL.Field(Of Guid)(value, "OptionalField_ID"))
                    ' Values of fields not included in the report are skipped.
                    If field IsNot Nothing Then row(field.Name) = DAL.Field(Of String)(value, "Value")
                Next
            End If
            table.Rows.Add(row)
        Next
        ' Compares the zone-converted time of day, so the window applies to the hours shown in the
        ' report.
        If SelectedTimeOnly Then
            ' Only the chosen hours of each day: the time of FromDate to the time of ToDate.
            For Each row As DataRow In table.Select().Where(Function(r) CDate(r("Date")).TimeOfDay < FromDate.TimeOfDay OrElse CDate(r("Date")).TimeOfDay > ToDate.TimeOfDay)
                table.Rows.Remove(row)
            Next
        End If

        ' Callers read the result by the table name "Transactions".
        Dim report As New DataSet()
        report.Tables.Add(table)
        Return report
    End Function

    Private Shared Sub AppendInFilter(Of TValue)(where As Text.StringBuilder, parameters As List(Of Object), column As String, values As IEnumerable(Of TValue))
        ' Materialised once, because it is both counted and indexed below.
        Dim list As List(Of TValue) = values.ToList()
        ' No values means no condition at all, not a filter that matches nothing.
        If list.Count = 0 Then Return
        ' Gives each column its own names, so they cannot clash with @From or @To. For example,
        ' a.Site_ID becomes @a_Site_ID0, @a_Site_ID1.
        Dim prefix As String = "@" & column.Replace(".", "_")
        where.Append($" AND {column} IN ({String.Join(", ", list.Select(Function(v, index) $"{prefix}{index}"))})")
        For index As Integer = 0 To list.Count - 1
            ' Added as name/value pairs in the same order as the names in the IN list.
            parameters.AddRange({$"{prefix}{index}", list(index)})
        Next
    End Sub

    Private Shared Function NameLookup(sql As String) As Dictionary(Of Guid, String)
        ' Expects each ID at most once, as ToDictionary throws on a repeated key.
        Return DAL.FillDataTable(sql).Rows.Cast(Of DataRow)().ToDictionary(Function(r) DAL.Field(Of Guid)(r, "ID"), Function(r) DAL.Field(Of String)(r, "Name"))
    End Function

    ''' <summary>
    ''' The report as a PDF (PDFsharp): the title when asked for, the report settings when
    ''' included, then the columns and rows of RunReport, on as many pages as they need.
    ''' </summary>
    Public Function RunPDFReport(includeHeader As Boolean) As IO.MemoryStream
        ' Only the table is used; the PDF draws its own title and settings line.
        Dim table As DataTable = RunReport(Enums.ReportFormat.PDF, includeHeader, False).Tables("Transactions")
        ' Must run before the first XFont is made, since the "Report" family exists only through
        ' this resolver.
        ReportFontResolver.Register()
        Dim font As New PdfSharp.Drawing.XFont(ReportFontResolver.FamilyName, 8)
        Dim boldFont As New PdfSharp.Drawing.XFont(ReportFontResolver.FamilyName, 8, PdfSharp.Drawing.XFontStyleEx.Bold)
        Const Margin As Double = 30, LineHeight As Double = 12
        Dim document As New PdfSharp.Pdf.PdfDocument()
        ' graphics, columnWidth and y are shared by the writeLine and newPage lambdas; newPage
        ' must run first to set all three.
        Dim graphics As PdfSharp.Drawing.XGraphics = Nothing
        Dim columnWidth As Double = 0
        Dim y As Double = 0
        Dim writeLine As Action(Of IEnumerable(Of String), PdfSharp.Drawing.XFont) =
            Sub(cells, lineFont)
                Dim x As Double = Margin
                For Each cell As String In cells
                    ' Each cell is cut to 4 pt less than its column, leaving a gap before the next
                    ' column.
                    graphics.DrawString(FitText(graphics, cell, lineFont, columnWidth - 4), lineFont, PdfSharp.Drawing.XBrushes.Black, New PdfSharp.Drawing.XRect(x, y, columnWidth, LineHeight), PdfSharp.Drawing.XStringFormats.TopLeft)
                    x += columnWidth
                Next
                y += LineHeight
            End Sub
        Dim columnNames As List(Of String) = table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToList()
        Dim newPage As Action =
            Sub()
                ' The previous page's drawing is closed before the next page is started.
                If graphics IsNot Nothing Then graphics.Dispose()
                Dim page As PdfSharp.Pdf.PdfPage = document.AddPage()
                page.Orientation = PdfSharp.PageOrientation.Landscape
                graphics = PdfSharp.Drawing.XGraphics.FromPdfPage(page)
                ' The title and the settings line span the page; the columns share it.
                columnWidth = page.Width.Point - 2 * Margin
                y = Margin
                ' Only the first page carries the title and the settings line; every page repeats
                ' the column names.
                If document.PageCount = 1 Then
                    If includeHeader Then writeLine({Utils.GetResource("TransactionReport")}, boldFont)
                    If IncludeReportSettings Then writeLine({ReportSettings}, font)
                End If
                ' All columns get equal widths; with 5 columns, each gets a fifth of the width
                ' between the margins.
                columnWidth /= Math.Max(columnNames.Count, 1)
                writeLine(columnNames, boldFont)
            End Sub
        newPage()
        For Each row As DataRow In table.Rows
            ' A new page starts when the next line would reach into the bottom margin.
            If y + LineHeight > graphics.PageSize.Height - Margin Then newPage()
            writeLine(row.ItemArray.Select(Function(value) ReportText(value)), font)
        Next
        ' The last page's graphics must be closed before the document is saved.
        graphics.Dispose()
        Dim stream As New IO.MemoryStream()
        ' False keeps the stream open, so it can be returned.
        document.Save(stream, False)
        ' Rewound so the caller reads the PDF from its start.
        stream.Position = 0
        Return stream
    End Function

    ''' <summary>
    ''' The text cut (with "...") to fit the width.
    ''' </summary>
    Private Shared Function FitText(graphics As PdfSharp.Drawing.XGraphics, text As String, font As PdfSharp.Drawing.XFont, width As Double) As String
        ' Text that already fits is returned whole, without an ellipsis.
        If graphics.MeasureString(text, font).Width <= width Then Return text
        Dim length As Integer = text.Length
        ' Drops one character at a time until text plus "..." fits. If even "..." alone is too
        ' wide, the length reaches 0 and only "..." is returned.
        Do While length > 0 AndAlso graphics.MeasureString(text.Substring(0, length) & "...", font).Width > width
            length -= 1
        Loop
        Return text.Substring(0, length) & "..."
    End Function

    ''' <summary>
    ''' A value of the report table as text: dates as yyyy-MM-dd HH:mm:ss.
    ''' </summary>
    Private Shared Function ReportText(value As Object) As String
        ' Other values use Convert.ToString; a DBNull cell becomes an empty string.
        Return If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(value))
    End Function

    ''' <summary>
    ''' The report as CSV (UTF-8): the title when asked for, the report settings when included,
    ''' the column names, then one line per transaction.
    ''' </summary>
    Public Function RunCsvReport(includeHeader As Boolean) As IO.MemoryStream
        ' Only the table is used; the title and settings lines are written below.
        Dim table As DataTable = RunReport(Enums.ReportFormat.Csv, includeHeader, False).Tables("Transactions")
        Dim csv As New Text.StringBuilder()
        If includeHeader Then csv.AppendLine(CsvField(Utils.GetResource("TransactionReport")))
        If IncludeReportSettings Then csv.AppendLine(CsvField(ReportSettings))
        ' The column names form the header row, quoted like every other field.
        csv.AppendLine(String.Join(",", table.Columns.Cast(Of DataColumn)().Select(Function(c) CsvField(c.ColumnName))))
        For Each row As DataRow In table.Rows
            csv.AppendLine(String.Join(",", row.ItemArray.Select(Function(v) CsvField(ReportText(v)))))
        Next
        ' Encoding.GetBytes writes no byte-order mark; the new stream already starts at position
        ' 0.
        Return New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(csv.ToString()))
    End Function

    Private Shared Function CsvField(value As String) As String
        ' Every field is quoted and inner quotes are doubled, so He said "hi" becomes "He said
        ' ""hi""". Nothing becomes "".
        Return """" & If(value, "").Replace("""", """""") & """"
    End Function
End Class

''' <summary>
''' Gives PDFsharp the font of the PDF report: Arial where Windows has it, else Liberation Sans
''' (same metrics) or DejaVu Sans from the system font folders.
''' </summary>
Friend Class ReportFontResolver
    Implements PdfSharp.Fonts.IFontResolver

    ''' <summary>
    ''' The family name the report's XFonts ask for. ResolveTypeface ignores the name and picks a
    ''' face by boldness alone.
    ''' </summary>
    Friend Const FamilyName As String = "Report"
    ''' <summary>
    ''' Searched in this order, with the first file found winning; the bold list mirrors it.
    ''' </summary>
    Private Shared ReadOnly RegularFiles As String() = {"arial.ttf", "LiberationSans-Regular.ttf", "DejaVuSans.ttf"}
    Private Shared ReadOnly BoldFiles As String() = {"arialbd.ttf", "LiberationSans-Bold.ttf", "DejaVuSans-Bold.ttf"}

    Friend Shared Sub Register()
        ' Sets this resolver only when none is set, so a resolver set earlier stays in use.
        If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New ReportFontResolver()
    End Sub

    Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
        ' The face name is just "Bold" or "Regular"; italic is not distinguished.
        Return New PdfSharp.Fonts.FontResolverInfo(If(bold, "Bold", "Regular"))
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
        ' The Windows font folder comes first. SpecialFolder.Fonts can be empty where it does not
        ' exist, which the filter below drops.
        Dim folders As String() = {Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts"}
        ' File names form the outer loop, so Arial in any folder wins over Liberation Sans, and
        ' Liberation Sans over DejaVu Sans.
        For Each fileName As String In If(faceName = "Bold", BoldFiles, RegularFiles)
            For Each folder As String In folders.Where(Function(f) f <> "" AndAlso IO.Directory.Exists(f))
                ' Searches subfolders too, as Linux keeps fonts in nested directories.
                Dim found As String = IO.Directory.EnumerateFiles(folder, fileName, IO.SearchOption.AllDirectories).FirstOrDefault()
                If found IsNot Nothing Then Return IO.File.ReadAllBytes(found)
            Next
        Next
        ' Reached only when no candidate file exists in any folder; the exception names the
        ' Liberation Sans regular file.
        Throw New IO.FileNotFoundException("No font for the PDF report: install fonts-liberation or fonts-dejavu.", RegularFiles(1))
    End Function
End Class
