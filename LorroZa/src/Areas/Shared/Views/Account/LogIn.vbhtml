@ModelType LorroZa.Client.Shared.LoginModel
<!DOCTYPE html>
<html>
<head><title>Log In</title></head>
<body>
<h1>Log In</h1>
@Using Html.BeginForm()
    @* The services' messages are markup. *@
    For Each e In ViewData.ModelState.Values.SelectMany(Function(m) m.Errors)
        @Html.Raw(e.ErrorMessage)
    Next
    @<label>User name @Html.TextBoxFor(Function(m) m.UserName)</label>
    @<label>Password @Html.PasswordFor(Function(m) m.Password)</label>
    @<button type="submit">Log In</button>
End Using
</body>
</html>
