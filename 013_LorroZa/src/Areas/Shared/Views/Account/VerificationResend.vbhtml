@ModelType LorroZa.Client.Shared.EmailVerificationResendModel
<!DOCTYPE html>
<html>
<head><title>Resend Verification</title></head>
<body>
<h1>Resend Verification</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
