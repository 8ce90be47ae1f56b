' Shared helpers that read explorer folders and entity types: they count and copy a folder's
' direct children, check whether a folder uses a tabbed form, and build the root-level expand path
' and preload tree.
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Models.ExplorerModel

Namespace ExplorerModel
    Public Class ExplorerModelHelper

		Public Shared Function GetChildCount(ByVal folder As ExplorerFolder) As Integer
			Return GetChildFolders(folder).Count 
		End Function

		Public Shared Function IsFolderTabbed(ByVal folder As ExplorerFolder) As Boolean
			' Compares against the short class name "TabbedForm", without namespace; a folder with
			' no form is never tabbed.
			Return (Not folder.Form Is Nothing) AndAlso (folder.Form.FormClass.Equals(GetType(TabbedForm).Name))
        End Function 

		Public Shared Function GetChildFolders(ByVal type As EntityType) As List(Of ExplorerFolder)
			Return GetChildFolders(type.RootFolder)
		End Function

		Public Shared Function GetChildFolders(ByVal parent As ExplorerFolder) As List(Of ExplorerFolder)
			' Copies into a new list, so callers can change the result without touching
			' parent.Children.
			Dim ret As New List(Of ExplorerFolder)
			For Each folder As ExplorerFolder in parent.Children
				ret.Add(folder)	
			Next
			Return ret
        End Function

        Public Shared Function GetExpandPath(ByVal entityTypeId As Integer) As List(Of Integer)
            Dim type = EntityType.Load(entityTypeId)
            ' The path holds only the root folder's id.
            Return New List(Of Integer) From {type.RootFolder.Id}
        End Function

        Public Shared Function GetNodesToPreload(ByVal entityTypeId As Integer) As List(Of ExplorerModelTreeNode)
            Dim type = EntityType.Load(entityTypeId)
            Dim root As ExplorerModelTreeNode = Nothing
            Dim ret = New List(Of ExplorerModelTreeNode)
            ' When Load returns Nothing, the list is empty. Otherwise it holds one root node with
            ' only its direct children, and Items stays unset when there are none.
            If Not type Is Nothing Then
                root = New ExplorerModelTreeNode(type)
                If (type.RootFolder.Children.Count > 0) Then
                    root.Items = New List(Of ExplorerModelTreeNode)
                    For Each child In type.RootFolder.Children
                        root.Items.Add(New ExplorerModelTreeNode(child))
                    Next
                End If
                ret.Add(root)
            End If
            Return ret
        End Function

    End Class
End Namespace
