' Serves the icon browser dialog and a paged JSON query over the 16x16 icon files on disk. Query
' lists file names matching the search term, optionally reversed for a descending sort, and counts
' them before paging. It then turns each file into a name/icon pair for the client.
Imports System.Web.Mvc
Imports Sydatra.Client.Web
Imports LorroZa.Web
Imports LorroZa.Models
Imports LorroZa.Client.Shared.Web.Filters

<Sydatra.Client.Web.Filters.HandleTransactionless> _
Public Class IconController
    Inherits SharedAreaController

    Function Browse() As ActionResult
        Return View("~/Areas/Shared/Views/Icons/IconBrowserDialog.vbhtml")
    End Function

    <HttpGet>
    Public Function Query(ByVal term As String, ByVal info As PageAndSortInfo) As ActionResult

        Dim sortDesc As Boolean = IconListIsSortedDescending(info)
        Dim files As List(Of String) = GetIconList(term, sortDesc)
        Dim icons As New List(Of Dictionary(Of String, String))
        Dim total As Integer = files.Count

        ' Paging applies only when both Skip and Take are given; totalCount keeps the unpaged
        ' count.
        If info.Skip.HasValue AndAlso info.Take.HasValue Then files = files.Skip(info.Skip.Value).Take(info.Take.Value).ToList

        files.ForEach(Sub(x)
                          Dim icon As New Dictionary(Of String, String)
                          ' Display name example: "Arrow_Left.png" becomes "arrow left".
                          icon.Add("name", System.IO.Path.GetFileNameWithoutExtension(x).ToLower.Replace("_", " "))
                          icon.Add("icon", x)
                          icons.Add(icon)
                      End Sub)

        Dim result = New With {.data = icons, .totalCount = total}

        Return Json(result, JsonRequestBehavior.AllowGet)
    End Function

    Private Function GetIconList(ByVal term As String, ByVal sortDescending As Boolean) As List(Of String)
        Dim iconsDir As String = Server.MapPath("~/application/icons/16x16")
        Dim files As IEnumerable(Of String)
        Dim iconList As List(Of String) = Nothing

        If String.IsNullOrEmpty(term) Then
            files = System.IO.Directory.EnumerateFiles(iconsDir)
        Else
            ' Spaces become underscores to match file naming and quotes are removed. A term with
            ' no wildcard is wrapped in asterisks, so "arrow left" searches "*arrow_left*".
            term = term.Replace(" ", "_").Replace("""", "")

            If Not term.Contains("*") Then
                term = String.Format("*{0}*", term)
            End If

            files = System.IO.Directory.EnumerateFiles(iconsDir, term, System.IO.SearchOption.TopDirectoryOnly)
        End If

        iconList = (From i In files Select System.IO.Path.GetFileName(i)).ToList
        ' Descending is the enumeration order reversed; no sort is applied, so ascending is
        ' whatever order the file system returns.
        If sortDescending Then iconList.Reverse()

        Return iconList
    End Function

    Private Function IconListIsSortedDescending(ByVal info As PageAndSortInfo)
        Dim sortDirection = "asc"

        If (info.Sort.Count > 0) Then
            sortDirection = info.Sort(0).dir
        End If

        Return (sortDirection = "desc")
    End Function

End Class
