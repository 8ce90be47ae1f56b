@ModelType LorroZa.Web.Hub.Modules.Reports.RenderedReportUIO
<!DOCTYPE html>
<html>
<head><title>@Model.ReportName</title></head>
<body>
<h1>@Model.ReportName</h1>
@Html.Raw(Model.Content)
</body>
</html>
