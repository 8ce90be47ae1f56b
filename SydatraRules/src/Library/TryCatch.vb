' Runs a try block and, on an exception, an optional catch block while the exception sits on the
' context's exception stack. An optional finally block runs last.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class TryCatch
    Inherits ActionBase

    Private ReadOnly TryBlock As Action
    Private ReadOnly CatchBlock As Action
    Private ReadOnly FinallyBlock As Action

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      Me.TryBlock = node.GetAction("try", True)
      Me.CatchBlock = node.GetAction("catch", False)
      Me.FinallyBlock = node.GetAction("finally", False)
    End Sub 'New

    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim result As Control = Control.Continue
      Try
        result = Me.TryBlock.Execute(ctx)

      Catch ex As Exception
        ' Without a catch block, the exception propagates once the finally block has run.
        If Me.CatchBlock Is Nothing Then Throw

        ' The exception is pushed so actions inside the catch block can reach it. It is popped in
        ' the Finally below even when the catch block throws, which keeps the stack balanced.
        ctx.Exceptions.Push(ex)

        Try
          result = Me.CatchBlock.Execute(ctx)
          If ctx.Exceptions.ReThrow() Then Throw

        Finally
          ctx.Exceptions.Pop()
        End Try

      Finally
        ' Only an Abort from the finally block changes the result, and it overrides whatever the
        ' try or catch block returned.
        If Me.FinallyBlock IsNot Nothing AndAlso Me.FinallyBlock.Execute(ctx) = Control.Abort Then
          result = Control.Abort
        End If
      End Try

      Return ConsumeBreak(result)
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("try", 0, 0, 2, 3)

        Me.RegisterLocalAction("try", 0, 0, Nothing)
        Me.RegisterLocalAction("catch", 1, 1, Nothing)
        Me.RegisterLocalAction("finally", 1, 2, Nothing)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New TryCatch(node)
      End Function 'Create

    End Class

  End Class 'TryCatch

End Namespace
