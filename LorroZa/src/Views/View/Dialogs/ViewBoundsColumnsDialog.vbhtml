@ModelType LorroZa.Models.Views.ViewBoundsColumnsDialog
<!DOCTYPE html>
<html>
<head><title>Columns</title></head>
<body>
<h1>Columns</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
