' Boolean rule term that checks tags on the entity chosen by the rule node, in one of two modes.
' In the first, a single tag is given as the node's name and validated at construction. In the
' second, any number of sub-terms, excluding depth, must each name a tag the entity has.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    Friend NotInheritable Class EntityHasTag
        Inherits BooleanTerm

        Private ReadOnly TagName As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            If node.HasName Then
                Me.TagName = node.GetName
                If Not Tags.Tag.Exists(Me.TagName) Then Throw New RuleException(node, "Tag not found: {0}", Me.TagName)
            End If
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
            ' Unlike the other boolean terms in this library, a missing entity yields False rather
            ' than Nothing.
            If entity Is Nothing Then Return False
            If Me.TagName IsNot Nothing Then
                Return entity.Tags.Contains(Me.TagName)
            Else
                For Each t In MyBase.Node.SubTerms.Where(Function(t2) t2.Keyword <> "depth")
                    Dim tag = t.GetString(ctx)
                    ' Blank values are skipped, so with no usable tags the result is True.
                    ' Example: an entity tagged a and b, with sub-terms "a" and " b ", gives True
                    ' after trimming.
                    If Not String.IsNullOrWhiteSpace(tag) AndAlso Not entity.Tags.Contains(tag.Trim) Then Return False
                Next
                Return True
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-tag-exists", {"ent-has-tag"}, 0, Integer.MaxValue)
                RegisterStringTerm("depth")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New EntityHasTag(node)
            End Function

        End Class

    End Class

End Namespace
