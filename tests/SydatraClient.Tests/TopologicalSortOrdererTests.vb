Imports System.IO
Imports System.Text
Imports System.Web.Hosting
Imports System.Web.Optimization
Imports Sydatra.Client.Web.Bundling

Public Class TopologicalSortOrdererTests

    ''' <summary>
    ''' A virtual file whose content is the given string, so no files are needed on disk.
    ''' </summary>
    Private Class TextFile
        Inherits VirtualFile
        Private ReadOnly _text As String
        Public Sub New(path As String, text As String)
            MyBase.New(path)
            _text = text
        End Sub
        Public Overrides Function Open() As Stream
            Return New MemoryStream(Encoding.UTF8.GetBytes(_text))
        End Function
    End Class

    Private Shared Function File(path As String, text As String) As BundleFile
        Return New BundleFile(path, New TextFile(path, text))
    End Function

    <Fact>
    Public Sub ReferencedFilesComeFirstAndOthersKeepTheirOrder()
        ' app.js refers to lib/core.js relative to /js/, which resolves to /js/lib/core.js, and
        ' ../shared/util.js resolves to /shared/util.js. core.js refers to the same util file by
        ' an absolute path, so util comes first, then core, then app; plain.js has no references
        ' and stays after app.js.
        Dim files = {
            File("/js/app.js", "/// <reference path=""lib/core.js"" />" & vbLf & "/// <reference path=""../shared/util.js"" />"),
            File("/js/plain.js", "var x;"),
            File("/js/lib/core.js", "/// <reference path=""/shared/util.js"" />"),
            File("/shared/util.js", "")}

        Dim ordered = New TopologicalSortOrderer().OrderFiles(Nothing, files).Select(Function(f) f.VirtualFile.VirtualPath)

        Assert.Equal({"/shared/util.js", "/js/lib/core.js", "/js/app.js", "/js/plain.js"}, ordered)
    End Sub

    <Fact>
    Public Sub FilesInACycleAreEachOrderedOnce()
        ' Each file references the other: the expected order is b then a, with each file appearing
        ' once.
        Dim files = {
            File("/a.js", "/// <reference path=""b.js"" />"),
            File("/b.js", "/// <reference path=""a.js"" />")}

        Dim ordered = New TopologicalSortOrderer().OrderFiles(Nothing, files).Select(Function(f) f.VirtualFile.VirtualPath)

        Assert.Equal({"/b.js", "/a.js"}, ordered)
    End Sub

End Class
