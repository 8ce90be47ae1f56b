' Base for toolbox entries that run a script action, holding its parameters and using the pdjs
' icon set.
Namespace Design
Public MustInherit Class ToolBoxAction
    Inherits ToolBoxItem


    Public ReadOnly Property Parameters As New Dictionary(Of String, Object)
    Sub New(name As String, icon As String, group As String, script As String)
        MyBase.New(name, icon, group, script, "pdjs")
    End Sub
End Class
End Namespace
