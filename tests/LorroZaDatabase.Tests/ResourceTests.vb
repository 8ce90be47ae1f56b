Imports System.IO
Imports Sydatra.Core.Security
Imports LorroZa.Core.Resources

''' <summary>
''' The web resources' library as the resource services and the data tags walk it: a file under a folder, found by
''' its path whatever its case, its path and content read back, and the folder's subtree counted and listed deepest
''' first for the delete.
''' </summary>
Public Class ResourceTests

    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub AFolderChildIsFoundByItsPath()
        Using CurrentUser.AsSystem()
            Dim folderID As Guid, fileID As Guid
            Using New DataSession
                Dim folder = Resource.CreateFolder(Nothing, "Scripts")
                folder.Persist()
                Dim inner = Resource.CreateFolder(folder, "Lib")
                inner.Persist()
                Dim file = Resource.CreateFile(inner, "Tools.js")
                file.SetStringContent("var x = 1;")
                file.Persist()
                folderID = folder.Id
                fileID = file.Id
            End Using

            Using New DataSession
                Dim file = Resource.LoadByPath("/scripts/lib/TOOLS.JS")
                Assert.Equal(fileID, file.Id)
                Assert.Equal("\Scripts\Lib\Tools.js", file.GetPath("\"))
                Assert.Equal("var x = 1;", file.GetStringContent())
                Assert.True(file.IsDynamic)
                Dim folder = Resource.Load(folderID)
                Assert.True(file.IsDescendantOf(folder))
                Assert.False(folder.IsDescendantOf(file))
                Assert.True(folder.HasSubFolders())
                Assert.Equal("Lib", Resource.LoadByName(folder, "lib").Name)
                Assert.Contains(folderID, Resource.GetChildIDs(Nothing))
                Assert.Equal(3, Resource.GetResourceCount(folderID))

                Dim ids = Resource.GetResourceIDs(folderID)
                Assert.Equal({fileID, file.Parent.Id, folderID}, ids)
                For Each id In ids
                    Resource.Load(id).Delete()
                    CurrentSession.Flush()
                Next
            End Using
            Using New DataSession
                Assert.Null(Resource.LoadByPath("/Scripts"))
            End Using
        End Using
    End Sub

End Class
