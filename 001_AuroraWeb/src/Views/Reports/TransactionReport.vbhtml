@ModelType TransactionReportViewModel
@Code
    ViewData("Title") = AuroraWebExtensions.RetrieveResource("TransactionReport")
    Dim deviceLists As New List(Of Tuple(Of String, String, IEnumerable(Of System.Data.DataRow), List(Of Guid))) From {
        Tuple.Create("PanelIDs", "Panels", Model.Panels, Model.PanelIDs),
        Tuple.Create("DoorIDs", "Doors", Model.Doors, Model.DoorIDs),
        Tuple.Create("AuxiliaryOutputIDs", "Auxiliary outputs", Model.AuxiliaryOutputs, Model.AuxiliaryOutputIDs),
        Tuple.Create("InputIDs", "Inputs", Model.Inputs, Model.InputIDs),
        Tuple.Create("IOCBOutputIDs", "IOCB outputs", Model.IOCBOutputs, Model.IOCBOutputIDs),
        Tuple.Create("IOCBInputIDs", "IOCB inputs", Model.IOCBInputs, Model.IOCBInputIDs),
        Tuple.Create("FloorIDs", "Floors", Model.Floors, Model.FloorIDs),
        Tuple.Create("IntrusionPartitionIDs", "Intrusion partitions", Model.IntrusionPartitions, Model.IntrusionPartitionIDs),
        Tuple.Create("IntrusionZoneIDs", "Intrusion zones", Model.IntrusionZones, Model.IntrusionZoneIDs),
        Tuple.Create("IntrusionAreaIDs", "Intrusion areas", Model.IntrusionAreas, Model.IntrusionAreaIDs),
        Tuple.Create("ScheduleIDs", "Schedules", Model.Schedules, Model.ScheduleIDs)}
    Dim timeParts As String() = {"hour", "minute", "second"}
End Code
<h2>@AuroraWebExtensions.RetrieveResource("TransactionReport")</h2>
@Using Html.BeginForm("RunReport", "Reports", FormMethod.Post)
    @Html.ValidationSummary(False)
    @Html.Hidden("VMID", Model.VMID)
    @Html.Hidden("previousSiteID", Model.SelectedSiteID)
    @Html.Hidden("SelectedTab", Model.SelectedTab)
    @<fieldset>
        <legend>Site</legend>
        <select id="SelectedSiteID" name="SelectedSiteID">
            <option value=""></option>
            @For Each site As Valvivio.Site In Model.SiteOptions
                @<option value="@site.ID" @(If(site.ID = Model.SelectedSiteID, "selected", ""))>@site.Name</option>
            Next
        </select>
        <button type="submit" formaction="@Url.Action("TransactionReport", "Reports")">Select</button>
    </fieldset>
    @<fieldset>
        <legend>Dates</legend>
        @For Each setting As Valvivio.Enums.DateSettings In [Enum].GetValues(GetType(Valvivio.Enums.DateSettings))
            @<label><input type="radio" name="DateSettings" value="@setting" @(If(setting = Model.DateSettings, "checked", "")) /> @setting</label>
        Next
        <div class="field">
            <label for="FromDateString">@AuroraWebExtensions.RetrieveResource("From") (MM/dd/yyyy)</label>
            @Html.TextBox("FromDateString", Model.FromDateString)
            @For index As Integer = 0 To 2
                Dim part As Integer = If(index = 0, Model.FromDateTime.Hours, If(index = 1, Model.FromDateTime.Minutes, Model.FromDateTime.Seconds))
                @<select name="FromDateTime" title="@timeParts(index)">
                    @For value As Integer = 0 To If(index = 0, 23, 59)
                        @<option value="@value" @(If(value = part, "selected", ""))>@value.ToString("00")</option>
                    Next
                </select>
            Next
        </div>
        <div class="field">
            <label for="ToDateString">@AuroraWebExtensions.RetrieveResource("To1") (MM/dd/yyyy)</label>
            @Html.TextBox("ToDateString", Model.ToDateString)
            @For index As Integer = 0 To 2
                Dim part As Integer = If(index = 0, Model.ToDateTime.Hours, If(index = 1, Model.ToDateTime.Minutes, Model.ToDateTime.Seconds))
                @<select name="ToDateTime" title="@timeParts(index)">
                    @For value As Integer = 0 To If(index = 0, 23, 59)
                        @<option value="@value" @(If(value = part, "selected", ""))>@value.ToString("00")</option>
                    Next
                </select>
            Next
        </div>
        <div class="field">
            <label for="LastNumberOfDaysText">Last number of days</label>
            @Html.TextBox("LastNumberOfDaysText", Model.LastNumberOfDaysText)
        </div>
        <div class="field">
            @Html.CheckBox("SelectedTimeOnly", Model.SelectedTimeOnly)
            <label for="SelectedTimeOnly">Only the selected time of each day</label>
        </div>
        <div class="field">
            <label for="SelectedRegionalTimeZone">Time zone</label>
            <select id="SelectedRegionalTimeZone" name="SelectedRegionalTimeZone">
                @For Each zone As TimeZoneInfo In Model.RegionalTimeZoneOptions
                    @<option value="@zone.Id" @(If(zone.Id = Model.SelectedRegionalTimeZone, "selected", ""))>@zone.DisplayName</option>
                Next
            </select>
        </div>
    </fieldset>
    @<fieldset>
        <legend>Columns</legend>
        @Html.CheckBox("IncludeReportSettings", Model.IncludeReportSettings) <span>Report settings</span>
        @Html.CheckBox("IncludeSiteReportColumn", Model.IncludeSiteReportColumn) <span>Site</span>
        @Html.CheckBox("IncludeACUReportColumn", Model.IncludeACUReportColumn) <span>Panel</span>
        @Html.CheckBox("IncludePersonReportColumn", Model.IncludePersonReportColumn) <span>Person</span>
        @Html.CheckBox("IncludeCredentialReportColumn", Model.IncludeCredentialReportColumn) <span>Credential</span>
        @For Each field As Valvivio.OptionalField In Model.CommonOptionalFields
            @<label><input type="checkbox" name="CommonOptionalFieldIDs" value="@field.ID" @(If(Model.CommonOptionalFieldIDs.Contains(field.ID), "checked", "")) /> @field.Name</label>
        Next
    </fieldset>
    If Model.SelectedSite IsNot Nothing Then
        @<fieldset id="transaction-types-tab">
            <legend>Transaction types</legend>
            <div class="field">
                @Html.CheckBox("AllTransactions", Model.AllTransactions) <label for="AllTransactions">All transactions</label>
            </div>
            @For Each transactionType As Valvivio.Enums.TransactionType In [Enum].GetValues(GetType(Valvivio.Enums.TransactionType))
                @<label class="option"><input type="checkbox" name="TransactionTypes" value="@transactionType" @(If(Model.TransactionTypes.Contains(transactionType), "checked", "")) /> @transactionType</label>
            Next
        </fieldset>
        @<fieldset id="device-filters-tab">
            <legend>Devices</legend>
            @For Each deviceList As Tuple(Of String, String, IEnumerable(Of System.Data.DataRow), List(Of Guid)) In deviceLists.Where(Function(l) l.Item3 IsNot Nothing AndAlso l.Item3.Any())
                @<div class="field">
                    <strong>@deviceList.Item2</strong>
                    @For Each row As System.Data.DataRow In deviceList.Item3
                        Dim deviceID As Guid = CType(row("ID"), Guid)
                        @<label class="option"><input type="checkbox" name="@deviceList.Item1" value="@deviceID" @(If(deviceList.Item4.Contains(deviceID), "checked", "")) /> @row("Name")</label>
                    Next
                </div>
            Next
        </fieldset>
        @<fieldset id="people-filters-tab">
            <legend>People</legend>
            @Html.Partial("TransReportPeopleFilters", Model)
        </fieldset>
    End If
    @<input type="submit" value="Run report" />
    @<button type="submit" formaction="@Url.Action("RunPDFReport", "Reports")">PDF</button>
    @<button type="submit" formaction="@Url.Action("RunCSVReport", "Reports")">CSV</button>
    @<button type="submit" formaction="@Url.Action("ResetTransactionReport", "Reports")">Reset</button>
End Using
