Imports Sydatra.Data.Collections

Namespace Explorer
''' <summary>
''' Represents a collection of Explorer Folders. This class cannot
''' be inherited.
''' </summary>
Public NotInheritable Class ExplorerFolderCollection : Inherits ListCollection(Of ExplorerFolder, ExplorerFolder)

    ' hide constructor
    Protected Sub New()
    End Sub

    Friend Sub New(parent As ExplorerFolder)
        MyBase.New(parent)
    End Sub

    ''' <summary>
    ''' Adds a folder to the collection.
    ''' </summary>
    ''' <param name="folder">The folder to add.</param>
    ''' <exception cref="InvalidOperationException">folder specifies a folder that
    ''' is already assigned to a collection.</exception>
    Public Sub Add(folder As ExplorerFolder)
        ' Any folder that already has a parent is rejected, even one whose parent is this
        ' collection's, so a folder sits in at most one collection.
        If folder.Parent IsNot Nothing Then
            Throw New InvalidOperationException("A folder cannot be added to multiple collections!")
        End If
        Items.Add(folder)
        folder.SetParent(Parent)
    End Sub

    ' used internally by ExplorerFolder.AddFolder when an index is supplied as an argument
    Friend Sub Insert(folder As ExplorerFolder, index As Integer)
        If folder.Parent IsNot Nothing Then
            Throw New InvalidOperationException("A folder cannot be added to multiple collections!")
        End If
        ' The index goes straight to the list, so an index past Count throws. There is no append
        ' fallback here, unlike Move.
        Items.Insert(index, folder)
        folder.SetParent(Parent)
    End Sub

    ' used internally by ExplorerFolder.MoveTo
    Friend Sub Move(src As ExplorerFolder, dst As ExplorerFolder, Optional index As Integer? = Nothing)

        ' Nothing happens unless src was really in this collection. An index at or past the
        ' target's count appends instead, e.g. index 5 with 3 children lands at position 3.
        If Items.Remove(src) Then
            If index.HasValue AndAlso (index.Value < dst.Children.Items.Count) Then
                dst.Children.Items.Insert(index.Value, src)
            Else
                dst.Children.Items.Add(src)
            End If
            src.SetParent(dst)
        End If

    End Sub

End Class
End Namespace
