' Appends string values to a list found in the context's list store. The list is located either by
' a fixed ID read at construction or by an "id" term evaluated at execution. Each remaining
' sub-term is evaluated as a string and appended using the node's separator, which defaults to a
' comma.
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Appends a string to a List.
    ''' </summary>
    Friend NotInheritable Class ListAppend
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("list-append", 1, Integer.MaxValue)
                Me.RegisterStringTerm("id", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New ListAppend(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly Separator As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)

            ' ID is read only when no "id" term exists, so GetList receives one of the two and
            ' Nothing for the other.
            If (Me.IDTerm Is Nothing) Then
                Me.ID = node.GetID()
            End If

            Me.Separator = node.GetSeparator(",")
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim lst As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
            ' When an "id" term is present it counts as the first sub-term, so the value terms
            ' start after it.
            Dim n As Integer = If(Me.IDTerm Is Nothing, 0, 1)

            For Each i In Me.Node.SubTerms.Skip(n)
                Dim itm As String = i.GetString(ctx)
                ' Blank or whitespace-only results are skipped rather than appended.
                If String.IsNullOrWhiteSpace(itm) Then Continue For

                lst.Append(itm, Me.Separator)
            Next

            Return Internals.Control.Continue
        End Function

    End Class


End Namespace
