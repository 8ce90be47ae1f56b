Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Optimization

Namespace Web.Bundling

    ''' <summary>
    ''' Orders a bundle's files so that each comes after the files that it references with
    ''' /// &lt;reference path="..." /&gt; (paths relative to the file, or ~/ rooted). Files that
    ''' don't depend on each other keep the bundle's order; files in a reference cycle keep it too.
    ''' </summary>
    Public Class TopologicalSortOrderer
        Implements IBundleOrderer

        ''' <summary>
        ''' Multiline makes ^ match at the start of each line, so only a reference comment that
        ''' opens its line counts. Group 1 takes the path inside single or double quotes, in any
        ''' letter case.
        ''' </summary>
        Private Shared ReadOnly ReferencePattern As New Regex("^\s*///\s*<reference\s+path\s*=\s*[""']([^""']+)[""']", RegexOptions.Multiline Or RegexOptions.IgnoreCase)

        Public Function OrderFiles(context As BundleContext, files As IEnumerable(Of BundleFile)) As IEnumerable(Of BundleFile) Implements IBundleOrderer.OrderFiles
            Dim list = files.ToList()
            ' Keys are normalized and compared ignoring case, so a reference that differs only in
            ' case, "." or ".." still finds its file. Of two files with the same normalized path,
            ' the later one is kept.
            Dim byPath = New Dictionary(Of String, BundleFile)(StringComparer.OrdinalIgnoreCase)
            For Each file In list
                byPath(NormalizePath(file.VirtualFile.VirtualPath)) = file
            Next

            Dim ordered As New List(Of BundleFile)
            Dim visiting As New HashSet(Of BundleFile)
            Dim done As New HashSet(Of BundleFile)
            ' Visiting in bundle order and appending each file only after its references gives a
            ' depth-first post-order.
            For Each file In list
                Visit(file, byPath, visiting, done, ordered)
            Next
            Return ordered
        End Function

        Private Shared Sub Visit(file As BundleFile, byPath As Dictionary(Of String, BundleFile), visiting As HashSet(Of BundleFile), done As HashSet(Of BundleFile), ordered As List(Of BundleFile))
            ' A file already placed returns at once, and so does one still on the current path,
            ' which ends the walk around a cycle.
            If done.Contains(file) OrElse Not visiting.Add(file) Then Exit Sub
            For Each reference In GetReferences(file)
                Dim target As BundleFile = Nothing
                ' References to files outside the bundle are skipped.
                If byPath.TryGetValue(reference, target) Then Visit(target, byPath, visiting, done, ordered)
            Next
            visiting.Remove(file)
            done.Add(file)
            ordered.Add(file)
        End Sub

        Private Shared Function GetReferences(file As BundleFile) As IEnumerable(Of String)
            Dim text As String
            ' Each file is read at most once, since done keeps Visit from coming back to it.
            Using reader As New StreamReader(file.VirtualFile.Open())
                text = reader.ReadToEnd()
            End Using
            Dim folder = VirtualPathUtility.GetDirectory(file.VirtualFile.VirtualPath)
            Return ReferencePattern.Matches(text).Cast(Of Match)().
                Select(Function(m) m.Groups(1).Value).
                Select(Function(p) NormalizePath(If(p.StartsWith("~"), VirtualPathUtility.ToAbsolute(p), If(p.StartsWith("/"), p, folder & p)))).ToList()
        End Function

        ''' <summary>
        ''' An absolute virtual path with "." and ".." resolved.
        ''' </summary>
        Private Shared Function NormalizePath(path As String) As String
            Dim parts As New List(Of String)
            For Each part In path.Replace("\"c, "/"c).Split("/"c)
                If part = "" OrElse part = "." Then Continue For
                If part = ".." Then
                    ' A ".." at the root is dropped, so "/../a" gives "/a".
                    If parts.Count > 0 Then parts.RemoveAt(parts.Count - 1)
                Else
                    parts.Add(part)
                End If
            Next
            Return "/" & String.Join("/", parts)
        End Function

    End Class

End Namespace
