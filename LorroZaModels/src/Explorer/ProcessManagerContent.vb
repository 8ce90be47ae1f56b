' Prepares client start-up data for managing the process of one entity. The constructor records
' whether a process is assigned, plus name fields. GetClientInitData adds ids and a
' ProcessManagerData built from the same entity.
Imports LorroZa.Core.Explorer

Namespace Explorer
    Public Class ProcessManagerContent
        Inherits ExplorerContent(Of BasicForm)

        Sub New(entity As Core.EntityBase, folder As Core.Explorer.ExplorerFolder)
            MyBase.New(entity, folder)
            Populate()
        End Sub

        Public Property IsAssignedProcess As Boolean

        Public Property EntityName As String

        Public Property EntityTypeName As String

        Private Sub Populate()
            ' True only when the entity has a process; the client receives this flag alongside the
            ' process data.
            IsAssignedProcess = (TargetEntity.Process IsNot Nothing)
            EntityName = TargetEntity.Name
            EntityTypeName = TargetEntity.Type.Name
        End Sub


        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"entityId", TargetEntity.Id},
                {"folderId", TargetFolder.Id},
                {"isAssignedProcess", IsAssignedProcess},
                {"processManagerData", New ProcessManagerData(TargetEntity)}
            }
        End Function

    End Class
End Namespace
