@ModelType LorroZa.Models.ExplorerModel.Folders.FolderCreateDialog
<!DOCTYPE html>
<html>
<head><title>New Folder</title></head>
<body>
<h1>New Folder</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
