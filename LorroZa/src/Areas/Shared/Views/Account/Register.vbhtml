@ModelType LorroZa.Client.Shared.RegisterModel
<!DOCTYPE html>
<html>
<head><title>Register</title></head>
<body>
<h1>Register</h1>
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
