' Action that resolves its real target from the execution context each time it runs and forwards
' execution to that target.
Namespace Internals
    Public MustInherit Class ActionProxy
        Inherits ActionBase

        Protected Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected MustOverride Function GetTarget(ctx As Context) As Action

        Protected Overrides Function Execute(ctx As Context) As Control
            Return GetTarget(ctx).Execute(ctx)
        End Function
    End Class

End Namespace
