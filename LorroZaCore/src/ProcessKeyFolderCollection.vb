Option Strict On
Option Explicit On

Imports Sydatra.Core
Imports Sydatra.Core.Internals

Public Class ProcessKeyFolderCollection
  Inherits MapCollection(Of ProcessKeyFolder, ProcessKey, Explorer.ExplorerFolder)

#Region " Constructors "

  Protected Sub New()
    ' for Hibernate
  End Sub

  Friend Sub New(ByVal parent As ProcessKey)
    MyBase.New(parent)
  End Sub

#End Region

#Region " Methods "

  ''' <summary> 
  ''' Add a folder to this collection, or return the existing entry for it.
  ''' </summary>
  Public Function Add(ByVal item As Explorer.ExplorerFolder) As ProcessKeyFolder
    Dim folder As ProcessKeyFolder = Nothing
    ' Entries are keyed by folder Id. Adding the same folder twice returns the first entry
    ' instead of creating a second one.
    If Not Items.TryGetValue(item.Id, folder) Then
      folder = New ProcessKeyFolder(Parent, item)
      Items(item.Id) = folder
    End If
    Return folder
  End Function

#End Region

End Class
