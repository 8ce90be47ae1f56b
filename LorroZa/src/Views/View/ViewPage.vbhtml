@Code
    ' The browser passes an anonymous object, the global and personal pages a ViewPageUIO; both carry Type and ViewStateId.
End Code
<!DOCTYPE html>
<html>
<head><title>View</title></head>
<body>
<div class="view-page" data-type="@Model.Type" data-view-state-id="@Model.ViewStateId"></div>
</body>
</html>
