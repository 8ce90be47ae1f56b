' Copies a core folder's name, icon and description into a simple model for the view.
Namespace Explorer

Public Class ExplorerFolderModel

    Sub New(folder As Core.Explorer.ExplorerFolder)
        Me.Name = folder.Name
        Me.Icon = folder.Icon
        Me.Description = folder.Description
    End Sub

    Property ID As Integer
    Property Name As String
    Property Icon As String
    Property Description As String

End Class

End Namespace
