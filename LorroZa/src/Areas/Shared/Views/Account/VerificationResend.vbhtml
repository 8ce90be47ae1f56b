@ModelType LorroZa.Client.Shared.EmailVerificationResendModel
<!DOCTYPE html>
<html>
<head><title>Resend Verification</title></head>
<body>
<h1>Resend Verification</h1>
@Using Html.BeginForm()
    @* The services' messages are markup. *@
    For Each e In ViewData.ModelState.Values.SelectMany(Function(m) m.Errors)
        @Html.Raw(e.ErrorMessage)
    Next
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
