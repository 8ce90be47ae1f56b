Imports Sydatra.Data
Imports Sydatra.Data.Collections

Namespace Processes

    ''' <summary>
    ''' Holds the children of a ProcessNode, or a Process's top-level nodes when Parent is Nothing.
    ''' </summary>
    Public NotInheritable Class ProcessNodeCollection
        Inherits ListCollection(Of ProcessNode, ProcessNode)

#Region " Properties "

        Protected Property Process As Process

#End Region

#Region " Constructors "

        Protected Sub New()
        End Sub

        Friend Sub New(parent As ProcessNode)
            MyBase.New(parent)
        End Sub

        ''' <summary>
        ''' The root form has no Parent; Add and Move check Parent Is Nothing to choose between
        ''' Process and Parent.
        ''' </summary>
        Friend Sub New(process As Process)
            Me.Process = process
        End Sub

#End Region

#Region " Methods "

        Public Overloads Sub Add(item As ProcessNode)

            ' A node can be in only one collection. Moving between collections goes through Move.
            If item.Parent IsNot Nothing Then Throw New InvalidOperationException("The ProcessNode is already in a collection.")


            'Verify the new node is a valid subnode or subprocess of the parent/process.

            If Parent Is Nothing Then
                If Process.IsValidChild(item) = False Then Throw New InvalidOperationException("Invalid child relationship!")
            ElseIf Parent.IsValidChild(item) = False Then
                Throw New InvalidOperationException("Invalid child relationship!")
            End If


            'Add the new node to the collection, and set the parent and process objects.

            item.SetParent(Parent)

            If Parent Is Nothing Then
                item.Process = Me.Process
            Else
                item.Process = Parent.Process
            End If

            Items.Add(item)


            'Iterate through the nodes, and set the parent, process, user, and user node.

            IterateNodes(item)

        End Sub

        Friend Sub Move(item As ProcessNode, dest As ProcessNode)

            If dest Is Nothing Then     'Move to the root of the process.

                If item.Process.IsValidChild(item) = False Then Throw New InvalidOperationException("Invalid child relationship!")

                ' Nothing moves, and no error is raised, unless item was in this collection.
                If Items.Remove(item) Then
                    ' Items are added directly because Add rejects nodes that still have a parent,
                    ' which item does at this point.
                    item.Process.Children.Items.Add(item)
                    item.SetParent(Nothing)

                    IterateNodes(item)
                End If
            Else    'Move to a node of the process.

                If dest.IsValidChild(item) = False Then Throw New InvalidOperationException("Invalid child relationship!")

                If Items.Remove(item) Then
                    dest.Children.Items.Add(item)
                    item.SetParent(dest)
                    item.Process = dest.Process

                    IterateNodes(item)
                End If
            End If

        End Sub

        Friend Sub Move(item As ProcessNode, dest As ProcessNode, after As Boolean)

            'Determine the collection that contains the destination node.

            Dim destCollection As ProcessNodeCollection = Nothing

            If dest.Parent Is Nothing Then      'Use the process's subnode collection.
                If dest.Process.IsValidChild(item) = False Then Throw New InvalidOperationException("Invalid child relationship!")
                destCollection = dest.Process.Children
            Else                                'Use the parent node's subnode collection.
                If dest.Parent.IsValidChild(item) = False Then Throw New InvalidOperationException("Invalid child relationship!")
                destCollection = dest.Parent.Children
            End If


            'Move the node to the specified collection.

            If Items.Remove(item) Then
                ' The index is read after the removal. For [A,B,C], moving A after C leaves [B,C];
                ' C is at 1, plus 1 gives 2, so the result is [B,C,A].
                Dim i As Integer = destCollection.IndexOf(dest)
                If after Then i += 1

                destCollection.Items.Insert(i, item)
                item.SetParent(dest.Parent)
                item.Process = dest.Process

                IterateNodes(item)
            End If

        End Sub

        ''' <summary>
        ''' Walks the subtree depth-first, calling SetParent on each child with its own parent node.
        ''' </summary>
        Private Sub IterateNodes(parent As ProcessNode)

            For Each child As ProcessNode In parent.Children
                child.SetParent(parent)
                IterateNodes(child)
            Next

        End Sub

#End Region

    End Class

End Namespace
