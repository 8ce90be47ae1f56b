''' <summary>
''' A client script module of the Manage area: the script type loaded on the client at Route.
''' </summary>
Public Class ModuleScript
    Public Property ID As String
    Public Property Label As String
    Public Property Script As String
    Public Property Route As String
End Class
