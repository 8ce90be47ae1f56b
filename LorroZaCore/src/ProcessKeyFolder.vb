' Pairs a ProcessKey with an ExplorerFolder as one entry of that key's HiddenFolders map, exposing
' the inherited Parent and Child as Key and Folder.
Imports Sydatra.Core

Public Class ProcessKeyFolder
  Inherits Internals.MapCollectionItem(Of ProcessKeyFolder, ProcessKey, Explorer.ExplorerFolder)

#Region " Properties "
  
  Public Overridable Property Key As ProcessKey
    Get
      Return Parent
    End Get
    Protected Set(value As ProcessKey)
      Parent = value
    End Set
  End Property

  Public Overridable Property Folder As Explorer.ExplorerFolder
    Get
      Return Child
    End Get
    Protected Set(value As Explorer.ExplorerFolder)
      Child = value
    End Set
  End Property

#End Region

#Region " Constructors "

  Protected Sub New()
    ' For Hibernate
  End Sub

  Friend Sub New(ByVal key As ProcessKey, ByVal folder As Explorer.ExplorerFolder)
    MyBase.New(key, folder)
  End Sub

#End Region

#Region " Methods "

  Public Overrides Sub Delete()
    ' Removal by folder from the key's HiddenFolders is tried first; the base Delete runs only
    ' when that Remove returns False.
    If Not Parent.HiddenFolders.Remove(Child) Then
      MyBase.Delete()
    End If
  End Sub

#End Region

End Class
