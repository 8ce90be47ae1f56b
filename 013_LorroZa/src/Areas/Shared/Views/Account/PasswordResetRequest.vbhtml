@ModelType LorroZa.Client.Shared.PasswordResetRequestModel
<!DOCTYPE html>
<html>
<head><title>Password Reset</title></head>
<body>
<h1>Password Reset</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
