' Keeps a process key's set of hidden explorer folders in step with a selection made on the
' client. GetClientInitData sends the current folder ids plus the entity type and its root folder.
' The client returns its choice as a JSON array of integers in HiddenFolders. Save then adds ids
' that are new and removes ids no longer chosen, leaving folders that appear in both lists
' untouched.
Imports System.Web.Script.Serialization
Imports LorroZa.Models.Common
Imports LorroZa.Core
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Explorer
Imports Newtonsoft.Json

Namespace Processes.ProcessNodes
Public Class FeatureHiddenFolders
    Inherits Feature(Of ProcessKey)

#Region "Public Methods"

    ' Save the selected Hidden Folders
    Public Overrides Sub Save()
        Dim inputFolders = New List(Of Integer)
        Dim existingFolders = New List(Of Integer)

        ' Get the folders selected in the UI
        If Not String.IsNullOrEmpty(HiddenFolders) Then
            ' An empty or missing string means nothing is selected, so Save removes every existing
            ' hidden folder that still loads.
            inputFolders = Serializer.Deserialize(Of List(Of Integer))(HiddenFolders)
        End If

        ' Get the current folders (elements on the object)
        existingFolders = Target.HiddenFolders.Select(Function(item) item.Folder.Id).ToList()

        ' Add the elements previously not selected
        For Each id As Integer In inputFolders
            ' Ids that load no folder are skipped; for example, input [3, 7] against existing [7,
            ' 9] adds 3 and removes 9.
            If Not existingFolders.Contains(id) AndAlso (PersistableBase(Of ExplorerFolder, Integer).Load(id) IsNot Nothing) Then
                Target.HiddenFolders.Add(PersistableBase(Of ExplorerFolder, Integer).Load(id))
            End If
        Next

        ' Remove the elements previously selected

        For Each id As Integer In existingFolders
            If Not inputFolders.Contains(id) AndAlso (PersistableBase(Of ExplorerFolder, Integer).Load(id) IsNot Nothing) Then
                Target.HiddenFolders.Remove(PersistableBase(Of ExplorerFolder, Integer).Load(id))
            End If
        Next

    End Sub

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
            {"hiddenFolders", GetHiddenFolders()},
            {"entityTypeId", CType(Target, ProcessNode).Process.EntityType.Id},
            {"rootFolderId", CType(Target, ProcessNode).Process.EntityType.RootFolder.Id}
        }
    End Function

#End Region

#Region "Private Methods"

    Private Function GetHiddenFolders() As List(Of Integer)
        Return Target.HiddenFolders.Select(Function(item) item.Folder.Id).ToList()
    End Function

#End Region

#Region "Properties"

    ' List of Hidden Folder Ids
    Public Property HiddenFolders As String

#End Region

End Class
End Namespace
