' Three actions register named definitions in the run-time context. A function is defined by the
' node's first sub-term, a procedure by a block wrapping the node, and a typed variable is built
' like the typed lists, with a contextual variable allowed only in the global scope. Each action
' reads its ID from the parsed node once, at construction, does its work on Execute and returns
' Continue. Each nested factory builds its action for one keyword, and the variable factory also
' passes "define" in an array next to its keyword.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class DefineFunction
    Inherits ActionBase

    Private ReadOnly ID As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' The first sub-term is handed over as a term object and is not evaluated here. The node
      ' must have at least one sub-term.
      ctx.Functions.Define(Me.Node, Me.ID, Me.Node.SubTerms(0))

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("define-func", 1, 1, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New DefineFunction(node)
      End Function 'Create

    End Class

  End Class 'DefineFunction


  Friend NotInheritable Class DefineProcedure
    Inherits ActionBase

    Private ReadOnly ID As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' A new Block over this node is created on every execution and stored under the ID.
      ctx.Procedures.Define(Me.Node, Me.ID, New Block(Me.Node))

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("define-proc", 0, 0, 1, Integer.MaxValue)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New DefineProcedure(node)
      End Function 'Create

    End Class

  End Class 'DefineProcedure


  Friend NotInheritable Class DefineVariable
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly Type As DataType


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
      Me.Type = node.GetDataType
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim var As IVariable = CreateVariable(ctx)

      ctx.Variables.Define(Me.Node, Me.ID, var)
      Return Control.Continue
    End Function 'Execute

    Private Function CreateVariable(ByVal ctx As Context) As IVariable
      Dim contextual As Boolean = Me.Node.IsContext

      ' A contextual variable declared in any non-global scope is rejected before any value is
      ' built.
      If contextual AndAlso Not ctx.ScopeStack.IsGlobal(Me.Node) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_VAR_CONTEXT_NOT_ALLOWED)
      End If

      Dim argsNode As New TreeNode(Me.Node, Me.Node.SubTerms, Nothing)

      Select Case Me.Type
        Case DataType.Boolean : Return New BooleanVariable(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Date : Return New DateVariable(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Decimal : Return New DecimalVariable(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Integer : Return New IntegerVariable(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Long : Return New LongVariable(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.String : Return New StringVariable(ctx, argsNode, Me.ID, Me.Type, contextual)

        ' Types other than the six above raise a rule error that names the type.
        Case Else
          Throw New RuleException(Me.Node, My.Resources.ERR_VAR_INVALID_TYPE, Me.Type)
      End Select
    End Function 'CreateVariable


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("define-var", {"define"}, 0, 1, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New DefineVariable(node)
      End Function 'Create

    End Class

  End Class 'DefineVariable

End Namespace
