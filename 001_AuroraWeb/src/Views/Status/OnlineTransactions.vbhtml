@ModelType OnlineTransactionsViewModel
@Code
    ViewData("Title") = "Online transactions"
End Code
<h2>Online transactions</h2>
@Using Html.BeginForm("OnlineTransactions", "Status", FormMethod.Get)
    @<div class="field">
        <label for="siteID">Site</label>
        @Html.DropDownList("siteID", New SelectList(Model.SiteOptions, "ID", "Name", Model.SelectedSiteID), "")
        <input type="submit" value="Show" />
    </div>
End Using
@If Model.SelectedSite IsNot Nothing Then
    @<form id="status-form" action="@Url.Action("OnlineTransactions")" method="post">
        @Html.Hidden("SelectedSiteID", Model.SelectedSiteID)
    </form>
    @<div id="status">
        @Html.Partial("PartialOnlineTransactions", Model)
    </div>
    @<script type="text/javascript">auroraRefresh("status-form", "status", 5);</script>
End If
