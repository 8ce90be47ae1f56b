' Runs another named rule set as though its actions were written in place. The constructor looks
' up the name, refuses it if the parent compiler context reports recursion, and registers a child
' context through AddReference. It then compiles once through RuleSetCache, so errors surface
' while the enclosing rules are built. Execute fetches the compiled set again with the same child
' context and name. It runs the set's sub-actions in order, and the first result that is not
' Control.None ends the loop and is returned through ConsumeBreak.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class [ExecuteScript]
        Inherits ActionBase

        Private ReadOnly Name As String
        Private ReadOnly [Child] As CompilerContext

        Private ReadOnly Property [Parent] As CompilerContext
            Get
                Return Me.Node.Context
            End Get
        End Property

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Name = node.GetName
            ' The recursion check comes before AddReference, so a script that reaches itself fails
            ' here instead of compiling without end.
            If Me.Parent.IsRecursive(Me.Name) Then
                Throw New RuleException(node, "Recursion is not supported.")
            End If

            Me.Child = Me.Parent.AddReference(Me.Name)

            ' Prematurely compile to catch errors
            Me.GetRuleSet()
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim rules = Me.GetRuleSet()
            ' A cache result of Nothing makes this action a no-op instead of an error.
            If (rules Is Nothing) Then
                Return Internals.Control.None
            Else
                Return Me.ExecuteRules(ctx, rules)
            End If
        End Function

        Private Function ExecuteRules(ByVal ctx As Context, ByVal rules As RuleSet) As Internals.Control
            For Each action In rules.Node.SubActions
                Dim ctrl = action.Execute(ctx)
                If (ctrl <> Internals.Control.None) Then
                    Return ConsumeBreak(ctrl)
                End If
            Next

            Return Internals.Control.None
        End Function

        Private Function GetRuleSet() As RuleSet
            Try
                Return RuleSetCache.Instance.GetRuleSet(Me.Child, Me.Name)
            Catch ex As RuleException
                ' RuleException.Rollup is given this node and the script name along with the inner
                ' error.
                Throw RuleException.Rollup(ex, Me.Node, Me.Name)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("execute", 0, 0, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New [ExecuteScript](node)
            End Function

        End Class

    End Class

End Namespace
