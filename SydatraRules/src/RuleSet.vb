' Acts as the root action of a compiled script. Execute records the script's name on the Context
' and runs its top-level actions in order, and GetKeywordCounts walks the node tree to tally how
' often each keyword is used. Instances come only from the nested Factory, because the constructor
' is private.
Imports Sydatra.Rules.Internals

Public NotInheritable Class RuleSet
  Implements Action

  Public ReadOnly Property Node As TreeNode Implements Action.Node
  Public ReadOnly Property Keyword As String Implements Action.Keyword
    Get
      Return Node.Keyword
    End Get
  End Property
  Public ReadOnly Property ScriptName As String
    Get
      Return Node.SourceName
    End Get
  End Property

  Private Sub New(ByVal node As TreeNode)

    _Node = node

  End Sub

  Public Function Execute(ByVal ctx As Context) As Control Implements Action.Execute

    Try
      ctx.ScriptName = Me.ScriptName

      For Each action In Node.SubActions
        ' Only Abort ends the run early; a Break returned by a top-level action is ignored and the
        ' next action runs.
        If action.Execute(ctx) = Control.Abort Then Return Control.Abort
      Next

    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(ex, My.Resources.ERR_FAILED_TO_EXEC_RULES)
    End Try

    Return Control.Continue

  End Function

  Public Function GetKeywordCounts() As Dictionary(Of String, Integer)

    Dim lu = New Dictionary(Of String, Integer)
    ' Passing False skips the root node, so the counts cover only nested terms and actions. For
    ' example, two "set" actions that each hold one "var" term give set=2 and var=2.
    UpdateCounts(lu, Node, False)

    Return lu

  End Function

  Private Sub UpdateCounts(ByVal map As Dictionary(Of String, Integer), ByVal node As TreeNode, Optional ByVal update As Boolean = True)

    If update Then
      Dim count As Integer
      If Not map.TryGetValue(node.Keyword, count) Then count = 0
      map(node.Keyword) = count + 1
    End If

    For Each term In node.SubTerms
      UpdateCounts(map, term.Node, True)
    Next

    For Each action In node.SubActions
      UpdateCounts(map, action.Node, True)
    Next

  End Sub


  Friend NotInheritable Class Factory
    Inherits LocalActionFactory

    ''' <summary>
    ''' Holds the single shared factory instance; its Create is the only path to a new RuleSet.
    ''' </summary>
    Friend Shared ReadOnly Property Instance As New Factory

    Private Sub New()
      MyBase.New(0, 0, 0, Integer.MaxValue)
    End Sub

    Public Overrides Function Create(ByVal node As TreeNode) As Action

      Return New RuleSet(node)

    End Function

  End Class

End Class
