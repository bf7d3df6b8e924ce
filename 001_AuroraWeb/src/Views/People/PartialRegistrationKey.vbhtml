@ModelType Valvivio.Credential
<div class="registration-key">Registration key of @Model.CardNumber: <strong>@Model.RegistrationKey</strong></div>
