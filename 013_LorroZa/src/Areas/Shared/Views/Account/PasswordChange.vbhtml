@ModelType LorroZa.Client.Shared.PasswordChangeModel
<!DOCTYPE html>
<html>
<head><title>Change Password</title></head>
<body>
<h1>Change Password</h1>
<p>@Model.Description</p>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<label>User name @Html.TextBoxFor(Function(m) m.Username)</label>
    @<label>Old password @Html.PasswordFor(Function(m) m.OldPassword)</label>
    @<label>New password @Html.PasswordFor(Function(m) m.NewPassword)</label>
    @<button type="submit">OK</button>
End Using
</body>
</html>
