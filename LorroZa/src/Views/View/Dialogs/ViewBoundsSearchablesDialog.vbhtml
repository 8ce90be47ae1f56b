@ModelType LorroZa.Models.Views.ViewBoundsSearchablesDialog
<!DOCTYPE html>
<html>
<head><title>Searchable Columns</title></head>
<body>
<h1>Searchable Columns</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
