@ModelType LorroZa.Models.Views.ViewBoundsFiltersDialog
<!DOCTYPE html>
<html>
<head><title>Filters</title></head>
<body>
<h1>Filters</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
