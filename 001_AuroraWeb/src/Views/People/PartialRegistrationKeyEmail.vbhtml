<div class="registration-key">@ViewData("Message")</div>
