' Picks the content model for an entity and folder. A tabbed folder is first redirected to a child
' folder. The form's model type is then created by reflection from the entity and the chosen
' folder. If no type results, or the type is not ExplorerContent, a plain ExplorerContent on that
' folder is returned.
Imports System.Reflection
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Web

Namespace Explorer
Public Class ExplorerContentFactory

    Public Shared Function GetContent(entity As EntityBase, folder As ExplorerFolder) As ExplorerContent
        Dim element As ExplorerContent = Nothing
        Dim type As Type = Nothing
        Dim newFolder As ExplorerFolder = Nothing
        ' If the redirect finds no folder, the original is kept, so newFolder is Nothing only when
        ' folder was.
        If ExplorerHelper.IsFolderTabbed(folder) Then newFolder = RedirectFromTabbedForm(folder, entity)
        newFolder = If(newFolder, folder)

        If newFolder.Form IsNot Nothing Then type = newFolder.Form.FormType.GetModelType()

        If type IsNot Nothing Then
            Try
                element = TryCast(Activator.CreateInstance(type, entity, newFolder), ExplorerContent)
            Catch ex As TargetInvocationException
                ' Activator wraps constructor exceptions, such as the rule violation TabbedContent
                ' throws, in TargetInvocationException; rethrowing the inner one surfaces the
                ' constructor's own exception.
                Throw ex.InnerException
            End Try
        End If

        ' The fallback is built on the redirected folder, the same one the model type came from.
        Return If(element, New ExplorerContent(entity, newFolder))
    End Function

    Private Shared Function RedirectFromTabbedForm(folder As ExplorerFolder, entity As EntityBase) As ExplorerFolder
        Dim target As ExplorerFolder = Nothing

        'First, retrieve tabbed child folder
        target = ExplorerHelper.GetChildFolders(ExplorerHelper.DisplayType.Tab, folder, entity).FirstOrDefault()

        If target Is Nothing Then target = ExplorerHelper.GetFirstAccessibleFolder(ExplorerHelper.DisplayType.Folder, folder, entity)

        Return target
    End Function

End Class
End Namespace
