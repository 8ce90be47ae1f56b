Imports Sydatra.Core.Security
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Services.Explorer.Model

''' <summary>
''' The built-in file type as the install seeds it, through the services' clients that the Manage screens call.
''' </summary>
Public Class FileTypeTests

    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub TheFileTypeIsListedWithItsViewAndItsExplorerTreeLoads()
        Using CurrentUser.AsUser("admin")
            Dim types = New EntityTypeServiceClient().ListManageable()
            Assert.False(types.HasError, types.Error?.Message)
            Dim file = types.Data.Single(Function(t) t.CustomID = "sys.file")
            Assert.True(file.ViewID.HasValue)

            Dim tree = New ExplorerModelServiceClient().LoadModelTree(file.ID.Value)
            Assert.False(tree.HasError, tree.Error?.Message)
            Assert.Equal("entity-type", tree.Data.Type)
        End Using
    End Sub

End Class
