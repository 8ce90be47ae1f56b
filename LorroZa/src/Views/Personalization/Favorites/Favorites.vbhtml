@ModelType LorroZa.Models.Personalization.Favorites
<!DOCTYPE html>
<html>
<head><title>Favorites</title></head>
<body>
<h1>Favorites</h1>
<div class="favorites" data-view-state-id="@Model.ViewStateId"></div>
</body>
</html>
