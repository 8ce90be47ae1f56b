@ModelType LorroZa.Client.Shared.MessageData
<!DOCTYPE html>
<html>
<head><title>Message</title></head>
<body>
<h1>@Model.Title</h1>
<p>@Model.Tagline</p>
<p>@Html.Raw(Model.Message)</p>
</body>
</html>
