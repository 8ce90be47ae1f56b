' Keeps the ordered children of a process node, or of a process when Me.Parent is Nothing, and
' keeps each node's Parent, Process and KeyId matching its place. Add and both Move methods check
' the owner's IsValidChild before changing anything. A node's index in Items is what
' ProcessNode.Sequence reports.
Namespace Processes
    ''' <summary>
    ''' Represents a collection of process nodes.
    ''' </summary>
    Public NotInheritable Class ProcessNodeList
        Inherits Sydatra.Data.Collections.ListCollection(Of ProcessNode, ProcessNode)

        Protected Property Process As Process

        Protected Sub New()
            ' Parameterless constructor for serialization.
        End Sub

        Friend Sub New(parent As ProcessNode)
            MyBase.New(parent)
        End Sub

        Friend Sub New(process As Process)
            Me.Process = process
        End Sub


        ''' <summary>
        ''' Appends the node as the last entry; a node whose Parent is already set is rejected, so
        ''' it must be detached first.
        ''' </summary>
        Public Overloads Sub Add(item As ProcessNode)
            If item.Parent IsNot Nothing Then
                Throw New InvalidOperationException("The ProcessNode is already in a collection.")
            ElseIf Me.Parent Is Nothing Then
                If Not Me.Process.IsValidChild(item) Then
                    Throw New InvalidOperationException("Invalid child relationship!")
                End If
            ElseIf Not Me.Parent.IsValidChild(item) Then
                Throw New InvalidOperationException("Invalid child relationship!")
            End If

            item.SetParent(Me.Parent)

            If Me.Parent Is Nothing Then
                item.Process = Me.Process
            Else
                item.Process = Me.Parent.Process
            End If

            Me.Items.Add(item)

            ' Descendants of the added node get Parent and KeyId refreshed, since their key may
            ' now come from a new ancestor.
            Me.IterateNodes(item)
        End Sub


        ''' <summary>
        ''' A Nothing dest moves the node to the top level of its own process; otherwise the node
        ''' becomes the last child of dest.
        ''' </summary>
        Friend Sub Move(item As ProcessNode, dest As ProcessNode)
            If dest Is Nothing Then
                If Not item.Process.IsValidChild(item) Then
                    Throw New InvalidOperationException("Invalid child relationship!")
                ElseIf Me.Items.Remove(item) Then
                    item.Process.Children.Items.Add(item)
                    item.SetParent(Nothing)

                    Me.IterateNodes(item)
                End If
            ElseIf Not dest.IsValidChild(item) Then
                Throw New InvalidOperationException("Invalid child relationship!")
            ElseIf Me.Items.Remove(item) Then
                dest.Children.Items.Add(item)
                item.SetParent(dest)
                item.Process = dest.Process

                Me.IterateNodes(item)
            End If
        End Sub

        Friend Sub Move(item As ProcessNode, dest As ProcessNode, after As Boolean)
            Dim destList As ProcessNodeList = Nothing

            If dest.Parent Is Nothing Then
                If Not dest.Process.IsValidChild(item) Then
                    Throw New InvalidOperationException("Invalid child relationship!")
                Else
                    destList = dest.Process.Children
                End If
            ElseIf Not dest.Parent.IsValidChild(item) Then
                Throw New InvalidOperationException("Invalid child relationship!")
            Else
                destList = dest.Parent.Children
            End If

            If Me.Items.Remove(item) Then
                ' The index is read after removal, so a move within one list lands right: in [A,
                ' B, C], moving A after C removes A, finds C at 1, adds 1 and inserts at 2, giving
                ' [B, C, A].
                Dim index As Integer = destList.IndexOf(dest)

                If after Then
                    index += 1
                End If

                destList.Items.Insert(index, item)

                item.SetParent(dest.Parent)
                item.Process = dest.Process

                Me.IterateNodes(item)
            End If
        End Sub

        ''' <summary>
        ''' Recurses depth first over the whole subtree, resetting each child's Parent and KeyId.
        ''' </summary>
        Private Sub IterateNodes(parent As ProcessNode)
            For Each node As ProcessNode In parent.Children
                node.SetParent(parent)
                Me.IterateNodes(node)
            Next node
        End Sub
    End Class
End Namespace
