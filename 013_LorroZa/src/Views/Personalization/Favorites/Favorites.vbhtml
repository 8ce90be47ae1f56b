@ModelType LorroZa.Models.Personalization.Favorites
<!DOCTYPE html>
<html>
<head><title>Favorites</title></head>
<body>
<h1>Favorites</h1>

</body>
</html>
