@ModelType LorroZa.Client.Shared.MessageData
<div class="message" id="@Model.ID">
<h1>@Model.Title</h1>
<p>@Model.Tagline</p>
<p>@Html.Raw(Model.Message)</p>
</div>
