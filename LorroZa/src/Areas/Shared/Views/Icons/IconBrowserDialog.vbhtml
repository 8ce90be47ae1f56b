<!DOCTYPE html>
<html>
<head><title>Icons</title></head>
<body>
<h1>Icons</h1>
<div class="icon-browser" data-query="@Url.Action("Query", "Icon")"></div>
</body>
</html>
