' Three actions remove a named function, procedure or variable from the matching table in the
' run-time context, mirroring the define actions. Each reads its ID once when built. On Execute,
' each calls Undefine on its table with the node and ID and returns Continue. The variable factory
' also passes "undefine" in an array next to its keyword.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class UndefineFunction
    Inherits ActionBase

    Private ReadOnly ID As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' Functions are removed from ctx.Functions, the table that DefineFunction fills.
      ctx.Functions.Undefine(Me.Node, Me.ID)

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("undefine-func", 0, 0, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New UndefineFunction(node)
      End Function 'Create

    End Class

  End Class 'UndefineFunction


  Friend NotInheritable Class UndefineProcedure
    Inherits ActionBase

    Private ReadOnly ID As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' Procedures are removed from ctx.Procedures, the table that DefineProcedure fills with
      ' Blocks.
      ctx.Procedures.Undefine(Me.Node, Me.ID)

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("undefine-proc", 0, 0, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New UndefineProcedure(node)
      End Function 'Create

    End Class

  End Class 'UndefineProcedure


  Friend NotInheritable Class UndefineVariable
    Inherits ActionBase

    Private ReadOnly ID As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' Variables are removed from ctx.Variables, where DefineVariable stores the typed variables
      ' it builds.
      ctx.Variables.Undefine(Me.Node, Me.ID)

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("undefine-var", {"undefine"}, 0, 0, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New UndefineVariable(node)
      End Function 'Create

    End Class

  End Class 'UndefineVariable

End Namespace
