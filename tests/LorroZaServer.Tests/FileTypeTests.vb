Imports Sydatra.Core.Security
Imports LorroZa.Services.Explorer.Model

''' <summary>
''' The built-in file type as the install seeds it, through the services' clients that the Manage screens call.
''' </summary>
Public Class FileTypeTests

    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub TheFileTypeLoadsWithItsViewAndItsExplorerTree()
        Using CurrentUser.AsUser("admin")
            ' Built in and not explorable, it is found by its custom ID rather than among the types that users make.
            Dim fileID As Integer
            Using New DataSession
                Dim file = LorroZa.Core.EntityType.Load("sys.file")
                Assert.NotNull(file.View)
                fileID = file.Id
            End Using

            Dim tree = New ExplorerModelServiceClient().LoadModelTree(fileID)
            Assert.False(tree.HasError, tree.Error?.Message)
            Assert.Equal("entity-type", tree.Data.Type)
        End Using
    End Sub

End Class
