' Removes items by index from a list in the context's list store. The list is located either by a
' fixed ID or by an "id" term. All index terms are evaluated first, and the removals are then done
' from the highest index to the lowest.
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Removes an item from a list by their index.
    ''' </summary>
    Friend NotInheritable Class ListRemoveAt
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("list-remove-at", 1, Integer.MaxValue)
                Me.RegisterStringTerm("id", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New ListRemoveAt(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)

            If (Me.IDTerm Is Nothing) Then
                Me.ID = node.GetID()
            End If
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim lst As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
            Dim n As Integer = If(Me.IDTerm Is Nothing, 0, 1)
            Dim idxs As New List(Of Integer)

            For Each i In Me.Node.SubTerms.Skip(n)
                Dim v As Integer? = i.GetInteger(ctx)
                ' Terms that yield no integer are ignored.
                If (v.HasValue) Then idxs.Add(v.Value)
            Next

            ' Descending order keeps the remaining indices valid. Removing 1 and 3 from [a,b,c,d]
            ' removes d and then b, leaving [a,c]. In ascending order, b would go first and index
            ' 3 would then be past the end. Duplicate indices are not merged, so each one causes
            ' its own removal.
            idxs.Sort(Function(a As Integer, b As Integer) b.CompareTo(a))

            For Each idx In idxs
                lst.RemoveAt(ctx, idx)
            Next

            Return Internals.Control.Continue
        End Function

    End Class


End Namespace
