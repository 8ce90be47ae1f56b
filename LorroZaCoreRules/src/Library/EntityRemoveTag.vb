Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Tags


Namespace Library
''' <summary>
''' Removes either one fixed named tag or the tags named by the subterms from the entity GetEntity
''' resolves.
''' </summary>
Friend NotInheritable Class EntityRemoveTag
    Inherits ActionBase

    '    ========================================================================
    '       Model: ent-tag-remove ({depth}...) (from.{depth})
    '           or ent-remove-tag ({depth}...) (from.{depth})
    '
    '    Purpose: Removes tags from an entity.
    '
    '  Arguments: 
    '      from - Optional string containing the target entity's depth.
    '   {depth} - Optional string containing a tag name.
    '
    '  Examples:
    '   ent-tag-remove "AWARDED" from.1                  'Removes the AWARDED tag from the target entity's parent.
    '   ent-tag-remove target ("TA", "PM") from.2        'Removes the TA and PM tag from the target entity's grandparent's target subentity.
    '
    ' Published: v6.1.39
    ' Last Update: v6.1.52
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly TagName As String

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        ' A fixed name is checked with Tag.Exists at construction. Names from subterms are never
        ' checked before being passed to Remove.
        If node.HasName Then
            TagName = node.GetName

            If Not Tag.Exists(TagName) Then Throw New RuleException(node, "Tag not found: {0}", TagName)
        End If
    End Sub

#End Region

#Region "Action Overrides"

    Protected Overrides Function Execute(ctx As Context) As Control
        Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetEntity(Node)

        ' If no entity is found, nothing is removed and the action continues without error.
        If entity IsNot Nothing Then
            If TagName IsNot Nothing Then
                entity.Tags.Remove(TagName)
            Else
                ' The depth term selects the entity, so it is excluded from the tag names.
                For Each term As Term In Node.SubTerms.Where(Function(t) t.Keyword <> "depth")
                    Dim name As String = term.GetString(ctx)

                    ' Blank tag names are skipped.
                    If Not String.IsNullOrWhiteSpace(name) Then entity.Tags.Remove(name)
                Next
            End If
        End If

        Return Control.Continue
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits ActionFactory

        Friend Sub New()
            ' ent-remove-tag is an alias. Zero terms are allowed, and with no fixed name nothing
            ' is then removed.
            MyBase.New("ent-tag-remove", New String() {"ent-remove-tag"}, 0, System.Int32.MaxValue)

            RegisterStringTerm("depth")
        End Sub

        Public Overrides Function Create(node As TreeNode) As Action
            Return New EntityRemoveTag(node)
        End Function
    End Class

#End Region

End Class
End Namespace
