' Runs the case blocks whose values match a control term, with an optional else block. The
' constructor gathers the case sub-actions, the optional else action, the all flag and the node's
' case sensitivity. Execute evaluates the on term and asks each CaseAction whether any of its
' value terms compares equal. Without all, the first match ends the switch; with all, every
' matching case runs in order until one returns something other than Continue.
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' Base switch action with collection of case blocks and an optional 
    ' else block. 
    Friend NotInheritable Class [Switch]
        Inherits ActionBase

        ''' <summary>
        ''' Each entry is built by CaseAction.Factory, which is why Execute can DirectCast the
        ''' entries to CaseAction.
        ''' </summary>
        Private ReadOnly CaseActions As List(Of Action)
        Private ReadOnly ElseAction As Action
        ''' <summary>
        ''' CompareAll comes from the all attribute and allows more than one matching case to run.
        ''' </summary>
        Private ReadOnly CompareAll As Boolean = False
        Private ReadOnly IgnoreCase As Boolean = False

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            ' Invoke the base constructor.
            MyBase.New(node)
            ' Store the case actions.
            CaseActions = node.GetActions("case", 1, Int32.MaxValue)
            ElseAction = node.GetAction("else")
            CompareAll = node.GetBoolean("all", False)
            IgnoreCase = node.IgnoreCase
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim matchFound As Boolean = False
            ' Get the control term I'm comparing.
            Dim controlTerm As Term = Node.SubTerms(0)
            ' Only evaluate if control is defined.
            If controlTerm.HasValue(ctx) Then
                For Each caseItem As Action In CaseActions
                    ' Cases are tested in document order. With on=3, and cases whose values are
                    ' "1,3" and "3", only the first case runs unless all is true.
                    If DirectCast(caseItem, CaseAction).Matches(ctx, controlTerm, IgnoreCase) Then
                        Dim result As Control = caseItem.Execute(ctx)
                        ' Without all, the first match returns at once. With all, a non-Continue
                        ' result such as Break or Abort still ends the scan early.
                        If Not CompareAll OrElse result <> Control.Continue Then
                            Return ConsumeBreak(result)
                        End If
                        ' A case can reach this line only by returning Continue, so matchFound
                        ' means at least one case ran to completion.
                        matchFound = True
                    End If
                Next
            End If
            ' The else block runs when no case matched, and that includes the case where the
            ' control term has no value.
            If Not matchFound AndAlso ElseAction IsNot Nothing Then
                Return ConsumeBreak(ElseAction.Execute(ctx))
            End If
            Return Control.Continue
        End Function

        ' Action factory.
        ' <switch on="term">
        '      <case values="...">...</case>...
        '      <else>...</else>
        ' </switch>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory for creating this type of action.
            Friend Sub New()
                MyBase.New("switch", 1, 1, 1, Int32.MaxValue)
                RegisterLocalTerm("on")
                RegisterLocalAction("case", New CaseAction.Factory)
                RegisterLocalAction("else")
            End Sub

            ' Create the action factory.
            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New [Switch](node)
            End Function

        End Class

        ''' <summary>
        ''' Sub-action type private to Switch. Its sub-terms are the case's comparison values, and
        ''' its body runs as an ordinary block.
        ''' </summary>
        Private NotInheritable Class CaseAction
            Inherits ActionBase

            ' Constructor.
            Private Sub New(ByVal node As TreeNode)
                MyBase.New(node)
            End Sub

            Friend Function Matches(ByVal ctx As Context,
                                     ByVal control As Term,
                                     ByVal ignoreCase As Boolean) As Boolean
                For Each subTerm As Term In Node.SubTerms
                    Dim compare As Integer? = control.CompareTo(ctx, subTerm, ignoreCase)
                    ' A Nothing comparison result counts as no match, the same as a non-zero one.
                    ' Only an exact 0 selects the case.
                    If compare Is Nothing OrElse compare <> 0 Then Continue For
                    Return True
                Next
                Return False
            End Function

            Protected Overrides Function Execute(ByVal ctx As Context) As Control
                Return ctx.ExecuteBlock(Node)
            End Function

            ' Action factory.
            ' <case values="expression">
            Friend NotInheritable Class Factory
                Inherits LocalActionFactory

                Friend Sub New()
                    MyBase.New(1, Int32.MaxValue, 1, Int32.MaxValue)
                End Sub

                Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                    Return New CaseAction(node)
                End Function

            End Class

        End Class

    End Class

End Namespace
