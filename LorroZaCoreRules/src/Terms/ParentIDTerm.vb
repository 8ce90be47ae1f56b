' Yields the parent ID of the first target entity, or its previous parent ID when the node asks
' for the old value and the parent has changed.
Imports Sydatra.Rules.Internals

Namespace Terms
    ''' <summary>
    ''' Integer term representing the current/effective parent of a targeted entity if it has a parent.
    ''' </summary>
    Friend NotInheritable Class ParentIDTerm
        Inherits IntegerTerm

#Region " Factory "

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("parent-id", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ParentIDTerm(node)
            End Function

        End Class

#End Region

        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.OldValue = node.UseOldValue
        End Sub

        Public Overrides Function GetInteger(ctx As Sydatra.Rules.Context) As Integer?
            Dim ent = DirectCast(ctx, EntityContext).GetTargetEntity(0)
            If ent Is Nothing Then Return Nothing

            ' When the old value is requested but the parent has not changed, the current parent
            ' is returned, which is also the old one. Example: a parent moved from 5 to 8 gives 5
            ' with the old value and 8 without.
            If Me.OldValue _
              AndAlso ent.HasParentChanged Then
                Return ent.PreviousParentID
            End If

            ' An entity with no parent gives Nothing rather than zero.
            If Not ent.HasParent() Then Return Nothing

            Return ent.GetParentID().Value
        End Function

    End Class

End Namespace
