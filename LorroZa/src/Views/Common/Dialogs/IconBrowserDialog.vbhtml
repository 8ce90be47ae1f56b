<!DOCTYPE html>
<html>
<head><title>Icons</title></head>
<body>
<h1>Icons</h1>
<div class="icon-browser" data-query="@Url.RouteUrl("Hub", New With {.controller = "IconBrowser", .action = "Query"})"></div>
</body>
</html>
