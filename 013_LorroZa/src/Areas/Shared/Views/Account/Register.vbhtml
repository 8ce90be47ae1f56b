@ModelType LorroZa.Client.Shared.RegisterModel
<!DOCTYPE html>
<html>
<head><title>Register</title></head>
<body>
<h1>Register</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
