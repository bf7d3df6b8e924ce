@ModelType LogOnModel
@Code
    ViewData("Title") = "Log on"
End Code
<h2>Log on</h2>
@Using Html.BeginForm()
    @Html.ValidationSummary(True)
    @<fieldset>
        <div class="field">
            @Html.LabelFor(Function(m) m.UserName)
            @Html.TextBoxFor(Function(m) m.UserName)
            @Html.ValidationMessageFor(Function(m) m.UserName)
        </div>
        <div class="field">
            @Html.LabelFor(Function(m) m.Password)
            @Html.PasswordFor(Function(m) m.Password)
            @Html.ValidationMessageFor(Function(m) m.Password)
        </div>
    </fieldset>
    @<fieldset>
        <legend>Change password (when asked to)</legend>
        <div class="field">
            @Html.LabelFor(Function(m) m.NewPassword)
            @Html.PasswordFor(Function(m) m.NewPassword)
            @Html.ValidationMessageFor(Function(m) m.NewPassword)
        </div>
        <div class="field">
            @Html.LabelFor(Function(m) m.NewPasswordVerification)
            @Html.PasswordFor(Function(m) m.NewPasswordVerification)
            @Html.ValidationMessageFor(Function(m) m.NewPasswordVerification)
        </div>
    </fieldset>
    @<input type="submit" value="Log on" />
End Using
