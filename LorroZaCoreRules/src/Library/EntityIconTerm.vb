' Computes an icon string for the entity the node resolves to, falling back in three steps. It
' uses the current process key's icon when the process option is set and the entity has a process,
' then the entity's own icon, then its type's icon.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    '''<summary>
    '''This term gets the icon for the entity, when empty, the one from the type is returned
    '''</summary>
    Friend NotInheritable Class EntityIconTerm
        Inherits StringTerm

        Private ReadOnly Process As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Process = node.GetBoolean("process", False)
        End Sub

        '''<inheritdoc/>
        Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
            Dim ent As EntityBase = CType(ctx, EntityContext).GetEntity(Node)

            If ent Is Nothing Then Return Nothing

            ' When this branch is taken, its result is returned even if the key has no icon, and
            ' the entity's own icon is not consulted.
            If Process AndAlso ent.Process IsNot Nothing Then
                Return ent.Process.Key.Icon
            End If

            ' Blank or whitespace-only icons count as missing, so "  " falls through to Type.Icon.
            If Not String.IsNullOrWhiteSpace(ent.Icon) Then
                Return ent.Icon
            End If

            Return ent.Type.Icon

        End Function

        '''<summary>
        '''Factory for EntityIconTerm
        '''</summary>
        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-icon", 0, 1)
                RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EntityIconTerm(node)
            End Function

        End Class

    End Class

End Namespace
