@ModelType LorroZa.Client.Shared.PasswordChangeModel
<!DOCTYPE html>
<html>
<head><title>Change Password</title></head>
<body>
<h1>Change Password</h1>
<p>@Model.Description</p>
@Using Html.BeginForm()
    @* The services' messages are markup. *@
    For Each e In ViewData.ModelState.Values.SelectMany(Function(m) m.Errors)
        @Html.Raw(e.ErrorMessage)
    Next
    @<label>User name @Html.TextBoxFor(Function(m) m.Username)</label>
    @<label>Old password @Html.PasswordFor(Function(m) m.OldPassword)</label>
    @<label>New password @Html.PasswordFor(Function(m) m.NewPassword)</label>
    @<button type="submit">OK</button>
End Using
</body>
</html>
