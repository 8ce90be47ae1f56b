@ModelType LorroZa.Web.Hub.Modules.Search.SearchResultsUIO
<!DOCTYPE html>
<html>
<head><title>Search</title></head>
<body>
<h1>Search</h1>
<p>@Model.TotalResults results for "@Model.Keyword" (page @(Model.PageIndex + 1) of @Model.TotalPages)</p>
<ul>
@For Each result In Model.Results
    @<li>@result.Name (@result.TypeName)</li>
Next
</ul>
</body>
</html>
