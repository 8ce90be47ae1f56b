' Carries search paging state and turns raw result rows into typed search hits. SearchInfo holds
' the requested page, the Take value and the total record count. SearchPager reads that info once,
' at construction, to compute the page count, the previous and next page numbers and a window of
' page links. SearchResult copies one row dictionary, keyed by the KEY_ constants, into properties
' and keeps a reference to the same SearchInfo.
Imports System.Collections.Generic
Imports LorroZa.Services
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Services.DesignerService
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Documents
Imports Sydatra.Data

Public Class SearchInfo
    Inherits PageAndSortInfo
    Public Property Filter As Int32?
    Public Property RecordCount As Double = 0
End Class

Public Class SearchPager
    Protected Property Info As SearchInfo
    Public ReadOnly Property Back As Double?
        Get
            ' Zero means there is no previous page: page 1 gives 0, page 4 gives 3.
            Return If(Page > 1, Page - 1, 0)
        End Get
    End Property
    Public ReadOnly Property Forward As Double?
        Get
            ' Zero means there is no next page: with 5 pages, page 5 gives 0 and page 2 gives 3.
            Return If(Pages > Page, Page + 1, 0)
        End Get
    End Property
    ''' <summary>
    ''' A missing, zero or negative requested page counts as page 1.
    ''' </summary>
    Public ReadOnly Property Page As Integer
        Get
            If Info.Page Is Nothing Then Return 1
            If Info.Page >= 1 Then Return Info.Page
            Return 1
        End Get
    End Property
    ''' <summary>
    ''' Keys and values are both the page number, added in ascending order by the constructor.
    ''' </summary>
    Public Property PageList As New Dictionary(Of Double, Double)
    Public ReadOnly Property Pages As Integer
        Get
            ' Rounds up so a partial last page counts: 95 records at the default Take of 10 give
            ' 9.5, so 10 pages.
            Return Math.Ceiling(Info.RecordCount / If(Info.Take, 10))
        End Get
    End Property

    ''' <summary>
    ''' Info must be set before Pages and Page are read. Up to 10 pages each get a link; beyond that
    ''' the window runs from the current page to 10 past it, cut at the last page: with 25 pages,
    ''' page 3 lists 3 to 13 and page 20 lists 20 to 25.
    ''' </summary>
    Public Sub New(ByRef info As SearchInfo)
        Me.Info = info
        If Me.Pages <= 10 Then
            For index As Double = 1 To Me.Pages
                Me.PageList.Add(index, index)
            Next
        Else
            For index As Double = Me.Page To Me.Page + 10
                If (index > Me.Pages) Then
                    Exit For
                End If
                Me.PageList.Add(index, index)
            Next
        End If
    End Sub
End Class

Public Class SearchResult

    Public Const KEY_ID As String = "ObjectId"
    Public Const KEY_TYPE As String = "ObjectType"
    Public Const KEY_TYPE_ID As String = "ObjectTypeId"
    Public Const KEY_TYPE_NAME As String = "TypeName"
    Public Const KEY_TYPE_ICON As String = "TypeIcon"
    Public Const KEY_ICON As String = "Icon"
    Public Const KEY_NAME As String = "Name"
    Public Const KEY_DESC As String = "Desc"

    Public Property ID As Integer
    Public Property Type As String
    Public Property TypeName As String
    Public Property TypeIcon As String
    Public Property Icon As String
    Public Property Name As String
    Public Property Description As String
    Public Property Info As SearchInfo

    Public Sub New(item As IDictionary(Of String, Object), info As SearchInfo)
        Me.ID = GetValue(Of Integer)(item, KEY_ID)
        Me.Type = GetValue(Of String)(item, KEY_TYPE)
        Me.TypeName = GetValue(Of String)(item, KEY_TYPE_NAME)
        Me.TypeIcon = GetValue(Of String)(item, KEY_TYPE_ICON)
        Me.Icon = GetValue(Of String)(item, KEY_ICON)
        Me.Name = GetValue(Of String)(item, KEY_NAME)
        Me.Description = GetValue(Of String)(item, KEY_DESC)
        Me.Info = info
    End Sub

    ''' <summary>
    ''' A missing key yields the type's default, 0 for ID and Nothing for strings; a present value
    ''' whose runtime type is not T makes DirectCast throw InvalidCastException.
    ''' </summary>
    Private Function GetValue(Of T)(dict As IDictionary(Of String, Object), key As String) As T
        If Not dict.ContainsKey(key) Then
            Return Nothing
        End If
        Return DirectCast(dict.Item(key), T)
    End Function
End Class
