@ModelType LorroZa.Web.Hub.Explorer.ExplorerUIO
<!DOCTYPE html>
<html>
<head><title>Explorer</title></head>
<body>
<h1>Explorer</h1>
<div class="explorer" data-entity-id="@Model.EntityId"></div>
</body>
</html>
