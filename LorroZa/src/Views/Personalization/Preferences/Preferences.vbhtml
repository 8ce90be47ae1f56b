@ModelType LorroZa.Models.Personalization.Preferences
<!DOCTYPE html>
<html>
<head><title>Preferences</title></head>
<body>
<h1>Preferences</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorFor(Function(m) m.Data)
    @<button type="submit">OK</button>
End Using
</body>
</html>
