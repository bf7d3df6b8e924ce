@ModelType ElevatorGroupAccessControlViewModel
@Code
    ViewData("Title") = "Elevator group access levels"
End Code
<h2>Elevator group access levels</h2>
@Using Html.BeginForm("ElevatorGroupAccessLevels", "GroupAccessLevels", FormMethod.Post)
    @<select name="SelectedSiteID">
        <option value=""></option>
        @For Each site As Valvivio.Site In Model.SiteOptions
            @<option value="@site.ID" @(If(site.ID = Model.SelectedSiteID, "selected", ""))>@site.Name</option>
        Next
    </select>
    @<select name="SelectedGroupID">
        <option value=""></option>
        @For Each group As Valvivio.Group In Model.Groups
            @<option value="@group.ID" @(If(group.ID = Model.SelectedGroupID, "selected", ""))>@group.Name</option>
        Next
    </select>
    @<select name="SelectedBankID">
        <option value="">All banks</option>
        @For Each bank As Valvivio.Bank In Model.Banks
            @<option value="@bank.ID" @(If(bank.ID = Model.SelectedBankID, "selected", ""))>@bank.Name</option>
        Next
    </select>
    @<input type="submit" value="Select" />
End Using
@Html.ValidationSummary(False)
@Html.Partial("PartialGroupAccessLevels", Model)
