@ModelType UserPreferencesViewModel
@Code
    ViewData("Title") = "Preferences"
    Dim principal As Valvivio.ValvivioPrincipal = CType(User, Valvivio.ValvivioPrincipal)
    Dim sites As List(Of Valvivio.Site) = Model.PreferredSites.Concat(Model.SiteOptions).OrderBy(Function(s) s.Name).ToList()
    Dim searchCriteria As PersonSearchCriteriaViewModel = Model.DefaultPersonSerachCritieraVM
End Code
<h2>Preferences</h2>
@Using Html.BeginForm("UserPreferences", "Account", FormMethod.Post)
    @Html.ValidationSummary(True)
    @Html.Hidden("ReturnURL", Model.ReturnURL)
    @<fieldset>
        <div class="field">
            <label for="PreferredLanguage">Language</label>
            <select id="PreferredLanguage" name="PreferredLanguage">
                @For Each culture As System.Globalization.CultureInfo In Model.CultureOptions
                    @<option value="@culture.Name" @(If(Model.PreferredLanguage IsNot Nothing AndAlso Model.PreferredLanguage.TwoLetterISOLanguageName = culture.Name, "selected", ""))>@culture.NativeName</option>
                Next
            </select>
        </div>
        <div class="field">
            @Html.CheckBox("EnrollNewPeopleInAllSites", Model.EnrollNewPeopleInAllSites)
            <label for="EnrollNewPeopleInAllSites">Enrol new people in all sites</label>
        </div>
        <div class="field">
            @Html.CheckBox("AutoEnrollCredToAllPersonsSites", Model.AutoEnrollCredToAllPersonsSites)
            <label for="AutoEnrollCredToAllPersonsSites">Enrol new credentials in all of the person's sites</label>
        </div>
    </fieldset>
    @<fieldset>
        <legend>Preferred sites</legend>
        @For Each site As Valvivio.Site In sites
            @<div class="field">
                <input type="checkbox" name="PreferredSites" id="PreferredSites_@site.ID" value="@site.ID" @(If(Model.PreferredSites.Any(Function(s) s.ID = site.ID), "checked", "")) />
                <label for="PreferredSites_@site.ID">@site.Name</label>
            </div>
        Next
    </fieldset>
    @<fieldset>
        <legend>Default people search</legend>
        <div class="field">
            <label for="SortOn">Sort on</label>
            @Html.DropDownList("SortOn", New SelectList(searchCriteria.SortOnOptions, searchCriteria.SortOn))
            @Html.DropDownList("SortDirection", New SelectList(searchCriteria.SortDirectionOptions, searchCriteria.SortDirection))
        </div>
        <div class="field">
            <label for="ActiveType">Active</label>
            @Html.DropDownList("ActiveType", New SelectList(searchCriteria.ActiveTypeOptions, searchCriteria.ActiveType))
        </div>
        <div class="field">
            @Html.CheckBox("IncludeDeletedPeople", searchCriteria.IncludeDeletedPeople)
            <label for="IncludeDeletedPeople">Include deleted people</label>
        </div>
    </fieldset>
    @<input type="submit" value="Save" />
    @<button type="submit" name="RefreshOnly" value="true">Reload</button>
    @Html.ActionLink("Close", "ExitUserPreferences", "Account", New With {.returnUrl = Model.ReturnURL}, Nothing)
End Using

<h3>Working sites</h3>
@Using Html.BeginForm("ChangeWorkingSites", "Account", FormMethod.Get)
    @Html.Hidden("returnUrl", Request.RawUrl)
    For Each site As Valvivio.Site In principal.EnrolledSites.OrderBy(Function(s) s.Name)
        @<div class="field">
            <input type="checkbox" name="workingSiteIDs" id="workingSiteIDs_@site.ID" value="@site.ID" @(If(principal.Sites.Any(Function(s) s.ID = site.ID), "checked", "")) />
            <label for="workingSiteIDs_@site.ID">@site.Name</label>
        </div>
    Next
    @<input type="submit" value="Change working sites" />
End Using
