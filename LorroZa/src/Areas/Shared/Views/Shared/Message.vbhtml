@Code
    ' The account pages pass a MessageModel (Name, Message); the other callers a MessageData (Title, Message).
    Dim title As String = If(TypeOf Model Is LorroZa.Client.Shared.MessageData, Model.Title, Model.Name)
End Code
<!DOCTYPE html>
<html>
<head><title>@title</title></head>
<body>
<h1>@title</h1>
<p>@Html.Raw(Model.Message)</p>
</body>
</html>
