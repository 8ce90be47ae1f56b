<!DOCTYPE html>
<html>
<head><title>Manage</title></head>
<body>
<h1>Manage</h1>

</body>
</html>
