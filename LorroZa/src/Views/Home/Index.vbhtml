@ModelType LorroZa.Models.Home
<!DOCTYPE html>
<html>
<head><title>Home</title></head>
<body>
<h1>Home</h1>
@If Model.UseMarkup Then
    @Html.Raw(Model.Markup)
Else
    @<iframe src="@Model.URL"></iframe>
End If
</body>
</html>
