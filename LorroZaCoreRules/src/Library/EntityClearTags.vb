Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Library
''' <summary>
''' Action that clears tags on the entity GetEntity resolves. A like or pattern value can limit
''' which tags are cleared.
''' </summary>
Friend NotInheritable Class EntityClearTags
    Inherits ActionBase

    '    ========================================================================
    '       Model: ent-tag-clear (from.{depth})
    '           or ent-clear-tags (from.{depth})
    '
    '  Examples:
    '   ent-tag-clear                      'Clears the tags of the target entity.
    '   ent-tag-clear from.1               'Clears the tags of the target entity's parent.
    '   ent-tag-clear from.2 like "TA"     'Clears all TA-tags from the target entity's grandparent.
    '
    ' Published: v6.0.95
    ' Last Update: v6.1.52
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly Pattern As String

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        ' like takes precedence over pattern when both are given. With neither, Pattern stays
        ' Nothing and Clear receives Nothing.
        If node.Contains("like") Then
            Pattern = node.GetString("like")
        ElseIf node.Contains("pattern") Then
            Pattern = node.GetString("pattern")
        End If
    End Sub

#End Region

#Region "Action Overrides"

    Protected Overrides Function Execute(ctx As Context) As Control
        Dim entity As LorroZa.Core.EntityBase = DirectCast(ctx, EntityContext).GetEntity(Node)

        ' If no entity is found at the requested depth, nothing is cleared and the action
        ' continues without error.
        If entity IsNot Nothing Then entity.Tags.Clear(Pattern)

        Return Control.Continue
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits ActionFactory

        Friend Sub New()
            ' ent-clear-tags is an alias. Takes zero or one term, registered as depth.
            MyBase.New("ent-tag-clear", New String() {"ent-clear-tags"}, 0, 1)

            RegisterStringTerm("depth")

            OnlyLocalTerms = True
        End Sub

        Public Overrides Function Create(node As TreeNode) As Action
            Return New EntityClearTags(node)
        End Function
    End Class

#End Region

End Class
End Namespace
