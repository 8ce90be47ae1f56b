' Returns the icon of the resolved entity's type and ignores any icon set on the entity itself.
' The entity is found through EntityContext.GetEntity with the node, which may carry the optional
' depth term the factory registers.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.EntityFields
Imports LorroZa.Core.Rules.Internals

Namespace Library


    '''<summary>
    '''This term gets the icon of the entity's type
    '''</summary>
    Friend NotInheritable Class EntityTypeIcon
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        '''<inheritdoc/>
        Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
            Dim ent As EntityBase = CType(ctx, EntityContext).GetEntity(Node)

            ' No entity yields Nothing; when an entity exists, its Type is read without a null
            ' check, so it must be set.
            If ent Is Nothing Then Return Nothing

            Return ent.Type.Icon

        End Function

        '''<summary>
        '''Factory for EntityTypeIcon
        '''</summary>
        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-type-icon", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityTypeIcon(node)
            End Function

        End Class

    End Class

End Namespace
