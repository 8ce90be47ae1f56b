@ModelType LorroZa.Models.Processes.ProcessNodes.StageOnExecuteDialog
<!DOCTYPE html>
<html>
<head><title>On Execute</title></head>
<body>
<h1>On Execute</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
