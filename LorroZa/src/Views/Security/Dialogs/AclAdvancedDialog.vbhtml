@ModelType LorroZa.Models.Security.AclAdvancedDialog
<!DOCTYPE html>
<html>
<head><title>Advanced Security</title></head>
<body>
<h1>Advanced Security</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
