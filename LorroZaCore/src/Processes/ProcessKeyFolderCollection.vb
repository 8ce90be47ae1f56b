' Map of folders for a ProcessKey, keyed by folder Id. Adding a folder either returns its existing
' entry or creates a ProcessKeyFolder bound to the parent key. The ID overload loads the folder
' first and does nothing if the load returns Nothing.
Imports Sydatra.Data
Imports Sydatra.Data.Collections

Namespace Processes

    Public Class ProcessKeyFolderCollection
        Inherits MapCollection(Of ProcessKeyFolder, ProcessKey, Explorer.ExplorerFolder)

#Region " Constructors "

        Protected Sub New()
        End Sub

        Friend Sub New(parent As ProcessKey)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Methods "

        Public Overloads Sub Add(folderID As Integer)
            Dim folder As Explorer.ExplorerFolder = Explorer.ExplorerFolder.Load(folderID)
            If folder Is Nothing Then Exit Sub
            Add(folder)
        End Sub

        Public Overloads Function Add(item As Explorer.ExplorerFolder) As ProcessKeyFolder
            Dim kf As ProcessKeyFolder = Nothing

            ' A folder that is already present returns its existing entry instead of adding a
            ' duplicate.
            If Items.TryGetValue(item.Id, kf) = False Then
                kf = New ProcessKeyFolder(Parent, item)
                Items(item.Id) = kf
            End If

            Return kf
        End Function

#End Region

    End Class

End Namespace
