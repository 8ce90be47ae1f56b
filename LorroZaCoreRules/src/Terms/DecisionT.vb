' Rule terms that expose the process decision carried by the current rule event: its custom ID,
' its name, and a case-insensitive test of that custom ID against a fixed or computed target. All
' three go through DecisionTerm.GetDecision. That method reads the decision from the context key
' RuleEvent.Context.DecisionID. When only an integer ID is stored there, it loads the decision and
' stores the object back under the same key. Later terms evaluated on the same context then reuse
' it. With a non-entity context or no decision ID, the string terms yield Nothing and the test
' yields False.
Imports System
Imports LorroZa.Core
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Rules.Terms
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals


Namespace Terms

    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Gets a decision's name.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class DecisionNameTerm
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Gets the name of the current <see cref="Processes.ProcessDecision"/>.</summary>
        ''' <param name="Ctx">  The ctx.</param>
        ''' <returns>The decision's name.</returns>
        '''-------------------------------------------------------------------------------------------------
        Public Overrides Function GetString(Ctx As Context) As String
            ' Uses the same lookup and cache as the custom-ID term, so both terms see one decision
            ' object for a given context.
            Dim decision = DecisionTerm.GetDecision(Ctx)
            ' A missing decision gives Nothing rather than an empty string, so an absent decision
            ' stays distinguishable from a blank name.
            If decision Is Nothing Then Return Nothing
            Return decision.Name
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-decision-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecisionNameTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Gets the custom ID of the current decision.</summary>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class DecisionTerm
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Gets the custom ID of the <see cref="ProcessDecision"/> defined by the event.</summary>
        ''' <param name="Ctx">  The ctx.</param>
        ''' <returns>The decision's custom ID.</returns>
        '''-------------------------------------------------------------------------------------------------
        Public Overrides Function GetString(Ctx As Context) As String
            Dim decision = GetDecision(Ctx)
            If decision Is Nothing Then Return Nothing
            Return decision.CustomId
        End Function


        ''' <summary>
        ''' Resolves the decision in two steps: a decision object already stored under the event key
        ''' is used as is, otherwise the same key is read as an integer ID and loaded. Returns
        ''' Nothing for a non-entity context, a missing ID, or an ID that ProcessDecision.Load does
        ''' not find.
        ''' </summary>
        Friend Shared Function GetDecision(Ctx As Context) As ProcessDecision
            ' The cast acts only as a gate; the lookups below go through Ctx itself, so any
            ' context that is not an EntityContext returns Nothing here.
            Dim dc As EntityContext = TryCast(Ctx, EntityContext)
            If dc Is Nothing Then Return Nothing

            Dim d = Ctx.GetObject(Of ProcessDecision)("RuleEvent.Context.DecisionID")
            If d Is Nothing Then
                Dim did = Ctx.GetInteger("RuleEvent.Context.DecisionID")
                If did.HasValue Then
                    d = ProcessDecision.Load(did.Value)
                    If d IsNot Nothing Then
                        ' Overwriting the integer ID with the loaded object caches it: a second
                        ' term on the same context, such as the name after the custom ID, takes
                        ' the first branch and skips Load. A failed Load leaves the key as it was,
                        ' so each later call tries the load again.
                        Ctx.SetObject("RuleEvent.Context.DecisionID", d)
                    End If
                End If
            End If

            Return d
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-decision", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecisionTerm(node)
            End Function
        End Class
    End Class


    '''-------------------------------------------------------------------------------------------------
    ''' <summary>Determines if the term value is a decision.</summary>
    ''' <remarks>This only returns a valid value if this is in the decision event.</remarks>
    '''-------------------------------------------------------------------------------------------------
    Friend NotInheritable Class IsDecisionTerm
        Inherits BooleanTerm


        '''-------------------------------------------------------------------------------------------------
        ''' <summary>Gets the decision's ID or name.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly TargetID As String

        '''-------------------------------------------------------------------------------------------------
        ''' <summary>The <see cref="Processes.ProcessDecision"/> name term.</summary>
        '''-------------------------------------------------------------------------------------------------
        Private ReadOnly TargetTerm As Term


        ''' <summary>
        ''' A sub-term, when present, takes priority and the node ID is not read; only one of
        ''' TargetTerm and TargetID is set.
        ''' </summary>
        Private Sub New(node As TreeNode)
            MyBase.New(node)
            If node.SubTerms.Count > 0 Then
                ' The content is a term
                TargetTerm = node.SubTerms(0)
            Else
                ' The content is the decision name
                TargetID = node.GetID()
            End If
        End Sub


        Public Overrides Function GetBoolean(Ctx As Context) As Boolean?
            Dim target = TargetID
            If TargetTerm IsNot Nothing Then
                target = TargetTerm.GetString(Ctx)
                ' A blank computed target counts as no match, so it never matches a blank
                ' CustomId; the fixed TargetID path skips this check.
                If String.IsNullOrWhiteSpace(target) Then Return False
            End If
            Dim d As ProcessDecision = DecisionTerm.GetDecision(Ctx)
            ' Returns False, not Nothing, when no decision is found, so outside a decision event
            ' the test simply fails.
            If d Is Nothing Then Return False

            ' Ordinal, case-insensitive comparison against the custom ID, not the name: a decision
            ' with CustomId "Approve" matches target "APPROVE".
            Return String.Equals(d.CustomId, target, StringComparison.OrdinalIgnoreCase)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-decision", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsDecisionTerm(node)
            End Function
        End Class
    End Class

End Namespace
