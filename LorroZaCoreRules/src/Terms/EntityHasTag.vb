' Tests the rule's entity for tags: with no sub-terms it checks the one tag name fixed when the
' term is built, otherwise every sub-term's value must be one of the entity's tags.
Imports Sydatra.Rules.Internals

Namespace Terms
    ''' <summary>
    ''' Boolean term indicating whether an entity has a specified tag or set of tags.
    ''' </summary>
    Friend NotInheritable Class EntityHasTag
        Inherits BooleanTerm

#Region " Factory "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"ent-tag-exists", "ent-has-tag"}, 0, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityHasTag(node)
            End Function

        End Class

#End Region

        Private ReadOnly TagName As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The fixed tag name is set only when there are no sub-terms, and the node's name is
            ' preferred over its trimmed string value.
            If node.SubTerms.Count = 0 Then
                If node.HasName() Then
                    Me.TagName = node.GetName()
                Else
                    Me.TagName = node.GetStringValue().Trim()
                End If
            End If
        End Sub

        Public Overrides Function GetBoolean(ctx As Sydatra.Rules.Context) As Boolean?
            Dim ent = CType(ctx, EntityContext).GetEntity(Me.Node, True)
            ' A missing entity gives False rather than Nothing, so this term never yields an
            ' unknown result.
            If ent Is Nothing Then Return False

            Dim tags = ent.GetTags()

            If Me.Node.SubTerms.Count = 0 Then
                ' Match single tag name
                ' e.g. "Can Vote"
                Return tags.Contains(Me.TagName)
            Else
                ' Match multiple tag names
                ' e.g. "Can Vote = 1" AND "Active = 1"
                For Each term In Me.Node.SubTerms
                    Dim value = term.GetString(ctx)
                    ' Every tag must match: a blank value or any absent tag returns False at once.
                    ' Values are trimmed, so tags "Active" and "Admin" with sub-terms "Active" and
                    ' " Admin " give True.
                    If String.IsNullOrWhiteSpace(value) OrElse Not tags.Contains(value.Trim) Then Return False
                Next

            End If

            Return True
        End Function

    End Class

End Namespace
