Imports System.IO
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Filters
Imports LorroZa.Models

''' <summary>
''' Every action in this controller skips the license check and runs under the transactionless
''' filter.
''' </summary>
<IgnoreLicenseCheck,
HandleTransactionless>
Public Class IconBrowserController
    Inherits HubAreaController

#Region "Actions"
    Function Dialog() As ActionResult
        Return View("~/Views/Common/Dialogs/IconBrowserDialog.vbhtml")
    End Function

    <HttpGet>
    Function Query(term As String, info As PageAndSortInfo) As ActionResult

        Dim searchResults = GetIconList(term)
        Dim r As New List(Of Dictionary(Of String, String))
        ' The count is taken before paging, so totalCount reflects every match and not just the
        ' returned page.
        Dim recordCount = searchResults.Count()

        If info.Skip IsNot Nothing AndAlso info.Take IsNot Nothing Then
            searchResults = searchResults.Skip(info.Skip).Take(info.Take).ToList()
        End If

        searchResults.ForEach(Sub(x)
                                  Dim dic = New Dictionary(Of String, String)
                                  ' The display name is the file name without its extension,
                                  ' lowercased, with underscores turned to spaces; for example
                                  ' "Add_User.png" gives "add user", while "icon" keeps
                                  ' "Add_User.png".
                                  dic.Add("name", Path.GetFileNameWithoutExtension(x).ToLower.Replace("_", " "))
                                  dic.Add("icon", x)
                                  r.Add(dic)
                              End Sub)
        Return Json(New With {.data = r, .totalCount = recordCount}, JsonRequestBehavior.AllowGet)
    End Function
    ''' <summary>
    ''' This returns bare file names, without the directory, from the top level of the 16x16 icons
    ''' folder; a null or empty term lists every file.
    ''' </summary>
    Private Function GetIconList(term As String) As List(Of String)
        Dim iconsDir As String = Server.MapPath("~/application/icons/16x16")
        Dim files As IEnumerable(Of String)

        If (String.IsNullOrEmpty(term)) Then
            files = Directory.EnumerateFiles(iconsDir)
        Else
            'This operation filters the icons in the requested dir based on the term
            'paramenter by adding a star on the left and right side of the param to search
            'using Directory.EnumerateFiles()
            term = term.Replace(" ", "_").Replace(Chr(34), "")
            ' A term that already contains * is used as the pattern unchanged; otherwise it is
            ' wrapped, so "red flag" becomes "red_flag" and then "*red_flag*".
            term = If(term.Contains("*"), term, String.Format("*{0}*", term))
            files = Directory.EnumerateFiles(iconsDir, term, SearchOption.TopDirectoryOnly)
        End If

        Return files.Select(Function(x) Path.GetFileName(x)).ToList()
    End Function
#End Region

End Class
