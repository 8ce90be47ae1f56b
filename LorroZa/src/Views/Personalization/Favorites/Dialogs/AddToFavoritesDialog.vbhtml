@ModelType LorroZa.Models.Personalization.AddToFavoritesDialog
<!DOCTYPE html>
<html>
<head><title>Add to Favorites</title></head>
<body>
<h1>Add to Favorites</h1>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @Html.EditorForModel()
    @<button type="submit">OK</button>
End Using
</body>
</html>
