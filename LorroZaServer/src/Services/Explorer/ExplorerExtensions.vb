' Extension methods that decide which explorer folders a request may see and open. IsAccessible
' tests a folder, and optionally every ancestor, against its active flag, an optional expression,
' the hidden flag and the process key's hidden-folder list. IterateNodes filters a folder's
' children with that test, and the children, folders and tabs wrappers choose which children
' count. GetAccessibleNode and IsSelectable build on these, and GetTabs turns a tab's accessible
' sibling tabs into DTOs with exactly one marked selected when any exist.
Imports System.Runtime.CompilerServices
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.Explorer
Imports LorroZa.Core.Processes
Imports LorroZa.Core

Namespace Services.Explorer
Module ExplorerExtensions

   <Extension()>
   Friend Function ExpandFolder(ByVal folder As ExplorerFolder) As List(Of Integer)
      Dim list As New List(Of Integer)
      ' Starting from the parent leaves the folder itself out; ids run from nearest parent up to
      ' the root, so for root(1) > a(2) > b(3), b gives [2, 1].
      folder = folder.Parent
      Do Until folder Is Nothing
         list.Add(folder.Id)
         folder = folder.Parent
      Loop
      Return list
   End Function

   <Extension()>
   Friend Function GetAccessibleNode(ByVal folder As ExplorerFolder, ByVal req As EntityRequest) As ExplorerFolder

      ' The search order is: first the accessible tab children, then the first other accessible
      ' child, then a depth-first search of every child, including inaccessible ones. Ancestors
      ' are always checked here, so a match needs an accessible chain up to the root. Nothing
      ' means no accessible folder was found anywhere below.
      For Each tab As ExplorerFolder In GetAccessibleTabs(folder, req, True)
         Return tab
      Next

      For Each folderOrTab As ExplorerFolder In GetAccessibleFolders(folder, req, True)
         Return folderOrTab
      Next

      For Each subFolder As ExplorerFolder In folder.Children
         Dim node As ExplorerFolder = GetAccessibleNode(subFolder, req)
         If node IsNot Nothing Then
            Return node
         End If
      Next

      Return Nothing

   End Function

   <Extension()>
   Friend Function GetAccessibleChildren(ByVal parent As ExplorerFolder, ByVal req As EntityRequest, ByVal ancestors As Boolean) As IEnumerable(Of ExplorerFolder)
      Return IterateNodes(parent, req, ancestors)
   End Function

   <Extension()>
   Friend Function GetAccessibleFolders(ByVal parent As ExplorerFolder, ByVal req As EntityRequest, ByVal ancestors As Boolean) As IEnumerable(Of ExplorerFolder)
      Return IterateNodes(parent, req, ancestors, False)
   End Function

   <Extension()>
   Friend Function GetAccessibleTabs(ByVal parent As ExplorerFolder, ByVal req As EntityRequest, ByVal ancestors As Boolean) As IEnumerable(Of ExplorerFolder)
      Return IterateNodes(parent, req, ancestors, True)
   End Function

   <Extension()>
   Friend Function IsAccessible(ByVal folder As ExplorerFolder, ByVal req As EntityRequest, ByVal ancestors As Boolean) As Boolean
      ' The context is created only when the first expression is met and is then reused for the
      ' rest of the chain.
      Dim context As Core.Expressions.ExpressionContext = Nothing
      Do Until folder Is Nothing
         ' Because these are ElseIf branches, a folder with an Expression skips the hidden and
         ' process-key checks. A hidden folder viewed by an admin still reaches the process-key
         ' check.
         If Not folder.IsActive Then
            Return False
         ElseIf folder.Expression IsNot Nothing Then
            If context Is Nothing Then
               context = New Core.Expressions.ExpressionContext(req.Entity)
            End If
            If Not folder.Expression.Evaluate(context) Then
               Return False
            End If
         ElseIf folder.IsHidden AndAlso Not req.IsAdmin Then
            Return False
         ElseIf req.SystemFlags.ProcessKeyHiddenFolders AndAlso req.Entity.Process IsNot Nothing AndAlso req.Entity.Process.Key.HiddenFolders.Contains(folder) Then
            Return False
         End If
         ' With ancestors False, only the folder itself is tested.
         If Not ancestors Then
            Return True
         End If
         folder = folder.Parent
      Loop
      Return True
   End Function

   <Extension>
   Friend Function IsSelectable(ByVal folder As ExplorerFolder, ByVal req As EntityRequest) As Boolean
      ' A tabbed folder is selectable only if at least one of its own tabs passes the check; the
      ' tab's ancestors are not checked.
      If Not folder.IsTabbed Then
         Return folder.HasForm
      End If
      Return GetAccessibleTabs(folder, req, False).Any()
   End Function

   <Extension()>
   Friend Function GetTabs(ByVal folder As ExplorerFolder, ByVal req As EntityRequest) As ExplorerTabCollection
      Dim tabs As New ExplorerTabCollection()

      ' For any folder that is not a tab under a tabbed parent, the collection stays empty.
      ' Otherwise it lists the sibling tabs, including this folder if accessible.
      If folder.IsTab AndAlso folder.IsParentTabbed Then
         Dim tabSelected As Boolean = False

         For Each tabfolder As ExplorerFolder In GetAccessibleTabs(folder.Parent, req, False)
            Dim t As New ExplorerTabDTO With {.EntityID = req.Entity.Id,
                                              .FolderID = tabfolder.Id,
                                              .FolderIcon = tabfolder.Icon,
                                              .FolderName = tabfolder.Name,
                                              .FolderDescription = tabfolder.Description,
                                              .IsHidden = tabfolder.IsHidden}
            If tabfolder.IsFileFolder Then
               ' The file count is per entity and is taken only for file folders.
               t.FileCount = tabfolder.FileCount(req.Entity.Id)
            End If
            If folder.Id = tabfolder.Id Then
               t.Selected = True
               tabSelected = True
            End If
            tabs.Add(t)
         Next

         ' If the current folder was filtered out, the first tab is selected instead.
         If Not tabSelected AndAlso tabs.Count > 0 Then
            tabs(0).Selected = True
         End If

      End If

      Return tabs

   End Function

   Private Iterator Function IterateNodes(ByVal parent As ExplorerFolder, ByVal req As EntityRequest, ByVal ancestors As Boolean, Optional ByVal tabs As Boolean? = Nothing) As IEnumerable(Of ExplorerFolder)
      ' Nothing yields every accessible child. True yields accessible tabs that have a form, and
      ' only under a tabbed parent. False skips tabs only when the parent is tabbed.
      If tabs.HasValue Then
         Dim parentTabbed As Boolean = parent.IsTabbed
         If tabs Then
            For Each child As ExplorerFolder In parent.Children
               If parentTabbed AndAlso child.IsTab AndAlso child.HasForm AndAlso child.IsAccessible(req, ancestors) Then
                  Yield child
               End If
            Next
         Else
            For Each child As ExplorerFolder In parent.Children
               If parentTabbed AndAlso child.IsTab Then
                  Continue For
               End If
               If child.IsAccessible(req, ancestors) Then
                  Yield child
               End If
            Next
         End If
      Else
         For Each child As ExplorerFolder In parent.Children
            If child.IsAccessible(req, ancestors) Then
               Yield child
            End If
         Next
      End If
   End Function

End Module
End Namespace
