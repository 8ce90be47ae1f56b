@ModelType LorroZa.Client.Shared.PasswordResetModel
<!DOCTYPE html>
<html>
<head><title>Password Reset</title></head>
<body>
<h1>Password Reset</h1>
@* The description is markup (ResourceMessage.FormatMessage). *@
@Html.Raw(Model.Description)
@Using Html.BeginForm()
    @* The services' messages are markup. *@
    For Each e In ViewData.ModelState.Values.SelectMany(Function(m) m.Errors)
        @Html.Raw(e.ErrorMessage)
    Next
    @Html.HiddenFor(Function(m) m.Code)
    @<label>New password @Html.PasswordFor(Function(m) m.NewPassword)</label>
    @<button type="submit">OK</button>
End Using
</body>
</html>
