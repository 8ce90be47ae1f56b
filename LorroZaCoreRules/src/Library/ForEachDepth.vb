' Walks from the current target entity up through its parents, running the node's nested rule once
' for each entity whose type passes an optional filter. The filter comes either from a literal
' types string, parsed and validated once in the constructor, or from a types term that is
' evaluated again on every run. A Nothing set from either route means no filter, so every ancestor
' is visited. A non-Continue result from the nested rule stops the walk and is passed through
' ConsumeBreak.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals


Namespace Library
Friend NotInheritable Class ForEachDepth
    Inherits ActionBase

    '    ========================================================================
    '       Model: for-each-depth ({types}) ({rule})
    '           or for-each-depth (types) ({rule})
    '           or for-each-depth ({rule})
    '
    '    Purpose:  Loops through entities from the target entity up, executing
    '              the rule for each entity of the given types.
    '
    '  Arguments: 
    '    types —   Optional string containing type names.
    '    rule —    The rule to be executed.
    '
    ' Published: v6.1.28
    ' Last Update: v6.1.52
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly Types As HashSet(Of String)
    Private ReadOnly TypesTerm As Term

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        ' A types term takes precedence over literal text, so Types stays Nothing whenever
        ' TypesTerm is set.
        TypesTerm = node.GetTerm("types")

        If TypesTerm Is Nothing AndAlso node.Contains("types") Then
            Dim text As String = node.GetString("types").Trim
            Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each name As String In text.Splitter(","c)
                ' Literal names are checked here, so an unknown type fails the rule when it is
                ' built; the term route in GetEntityTypes silently drops unknown names instead.
                If Not EntityType.Exists(name) Then Throw New RuleException(node, "Entity Type not found: {0}", name)

                [set].Add(name)
            Next

            ' If no names were collected, Types stays Nothing, which Execute reads as no filter
            ' rather than as a filter that matches nothing.
            If [set].Count > 0 Then Types = [set]
        End If
    End Sub

#End Region

#Region "Action Overrides"

    Protected Overrides Function Execute(ctx As Context) As Control
        Dim ectx As EntityContext = DirectCast(ctx, EntityContext)
        Dim entity As LorroZa.Core.EntityBase = ectx.GetTargetEntity(0)
        Dim [set] As HashSet(Of String) = GetEntityTypes(ctx)

        While entity IsNot Nothing
            ' Both sets use OrdinalIgnoreCase, so types "task" matches an entity whose type
            ' CustomId is "Task".
            If [set] Is Nothing OrElse [set].Contains(entity.Type.CustomId) Then
                Dim con As Control = ectx.ExecuteUsing(Node, entity.Id)

                ' Any other control value ends the walk early, and ConsumeBreak decides what is
                ' handed back to the caller.
                If con <> Control.Continue Then Return ConsumeBreak(con)
            End If

            ' The loop ends once GetParent returns Nothing, after the topmost entity has been
            ' handled.
            entity = entity.GetParent
        End While

        Return Control.Continue
    End Function

    Private Function GetEntityTypes(ctx As Context) As HashSet(Of String)
        If TypesTerm Is Nothing Then Return Me.Types

        Dim text As String = TypesTerm.GetString(ctx)

        ' A blank evaluated value disables the filter, the same as omitting types.
        If String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each name As String In text.Splitter(","c)
            If EntityType.Exists(name) Then [set].Add(name)
        Next

        ' If every name is unknown, the result is Nothing and the walk visits all entities; for
        ' example, a term evaluating to "Foo,Bar" with neither type existing runs the rule for
        ' every ancestor.
        Return If([set].Count = 0, Nothing, [set])
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits ActionFactory

        Friend Sub New()
            MyBase.New("for-each-depth", 0, 1, 1, System.Int32.MaxValue)

            RegisterStringTerm("types")
        End Sub

        Public Overrides Function Create(node As TreeNode) As Action
            Return New ForEachDepth(node)
        End Function
    End Class

#End Region

End Class
End Namespace
