' A feature lets the user choose which folders of the process key's entity type are hidden. Load
' fetches the folder tree from the explorer model service and copies the target's hidden folder
' ids. Save writes the ids back after the base save. MeetsLoadConditions makes the feature depend
' on the target's HiddenFoldersEnabled flag.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Web.Manage.Modules.ExplorerModel

Namespace Process

    <MacroEditor(Script:="PDJS.Manage.Process.HiddenFoldersEditor")>
    Public Class HiddenFoldersFeature
        Inherits Feature(Of ProcessKeyUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        Public Property Nodes As List(Of ExplorerModelNodeUIO)
        Public Property HiddenNodeIds As List(Of Integer)

        Public Overrides Sub Load()

            MyBase.Load()

            Nodes = LoadFolders()

            HiddenNodeIds = Target.HiddenFolderIds

        End Sub

        Public Overrides Sub Save()

            MyBase.Save()

            Target.HiddenFolderIds = HiddenNodeIds

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            Return Target.HiddenFoldersEnabled

        End Function

        Private Function LoadFolders() As List(Of ExplorerModelNodeUIO)

            Dim list As ExplorerModelNodeCollectionUIO
            Dim response As Sydatra.Services.ServiceResponse(Of ExplorerModelNodeDTO)
            Dim client As IExplorerModelService = New ExplorerModelServiceClient

            response = client.LoadModelTree(Target.EntityTypeId)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If

            ' The root DTO is mapped to a UI node and only its Nodes children are kept, so the
            ' root itself never appears in the result.
            list = AutoMapper.Mapper.Map(Of ExplorerModelNodeUIO)(response.Data).Nodes

            ' The identity Select plus ToList turns the collection type into a new List(Of
            ' ExplorerModelNodeUIO), as the return type requires.
            Return list.Select(Function(node) node).ToList

        End Function

    End Class

End Namespace
