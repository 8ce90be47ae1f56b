' Defines three drop-down list editors. Two have fixed entries that map labels to the strings
' "false" and "true", for visibility and for folder-or-tab display. The third lists the form types
' fetched from the explorer model service.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace ExplorerModel
    Public Class VisibleToEditor
        Inherits ListEditorBase

        Protected Overrides Sub PopulateList(list As List(Of ListItem))
            list.Add(New ListItem("Everyone", "false"))
            list.Add(New ListItem("Adminisrators Only", "true"))
        End Sub
    End Class

    Public Class DisplayAsEditor
        Inherits ListEditorBase

        Protected Overrides Sub PopulateList(list As List(Of ListItem))
            list.Add(New ListItem("Folder", "false"))
            list.Add(New ListItem("Tab", "true"))
        End Sub
    End Class

    Public Class ExplorerFolderTypeEditor
        Inherits ListEditorBase

        Protected Overrides Sub PopulateList(list As List(Of ListItem))
            Dim service As LorroZa.Services.Explorer.Model.IExplorerModelService

            ' The empty value means the folder has no form type; it is always the first entry,
            ' placed before the service results.
            list.Add(New ListItem("Empty Folder", ""))

            service = New LorroZa.Services.Explorer.Model.ExplorerModelServiceClient()

            ' A new service client is created on each call, and each form type is listed by its
            ' Name with CustomID as its value.
            With service.GetFormTypes()
                For Each type As LorroZa.Services.Explorer.Model.FormTypeDTO In .Data
                    list.Add(New ListItem(type.Name, type.CustomID))
                Next
            End With
        End Sub
    End Class
End Namespace
