Imports System.IO
Imports LorroZa.Web.Shared.Modules.Resources
Imports Sydatra.Client.Environment

''' <summary>
''' The disk cache of the served resources, under "resources" in the working directory (a folder of the test run,
''' named in mixed case) of the application at the site's root.
''' </summary>
Public Class ResourceCacheTests

    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "LorroZaWebSharedModules.Tests")

    Private NotInheritable Class WorkingFolder
        Inherits WorkingDirectoryBinding
        Protected Overrides Function Bind() As String
            Return Root
        End Function
    End Class

    Private NotInheritable Class SiteRoot
        Inherits VirtualDirectoryBinding
        Protected Overrides Function Bind() As String
            Return ""
        End Function
    End Class

    Shared Sub New()
        Directory.CreateDirectory(Root)
        Dim package As New BindingPackage
        package.Globals.AddBinding(New WorkingFolder)
        package.Globals.AddBinding(New SiteRoot)
        ClientEnvironment.Initialize(Function() Nothing, package)
    End Sub

    <Fact>
    Public Sub AFileCachedUnderTheResourcesPathIsReadBackByItsPath()
        ResourceCache.Invalidate()
        ResourceCache.Cache("/resources/img/logo.png", {1, 2, 3})
        Using file = ResourceCache.GetFile("/img/logo.png")
            Assert.NotNull(file)
        End Using
    End Sub

    <Fact>
    Public Sub InvalidatingTheWorkingDirectoryKeepsIt()
        ResourceCache.Invalidate(Root)
        Assert.True(Directory.Exists(Root))
    End Sub

End Class
