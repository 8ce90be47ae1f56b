@ModelType LorroZa.Client.Shared.LoginModel
<!DOCTYPE html>
<html>
<head><title>Log In</title></head>
<body>
<h1>Log In</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<label>User name @Html.TextBoxFor(Function(m) m.UserName)</label>
    @<label>Password @Html.PasswordFor(Function(m) m.Password)</label>
    @<button type="submit">Log In</button>
End Using
</body>
</html>
