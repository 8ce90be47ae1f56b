' Collects paging, search and sort options from request values into a PageAndSortInfo. The binder
' ignores the model name and reads fixed, unprefixed keys plus indexed sort entries from the
' controller's value provider. Bind runs the same two steps for callers that supply their own
' provider or an existing object. Missing keys leave the matching property Nothing.
Imports System.Web.Mvc
Imports System
Imports LorroZa.Models.Framework


Public Class PageAndSortInfo

    Public Class SortInfo
        Public Property field As String
        Public Property dir As String
        Public ReadOnly Property direction As Integer
            Get
                ' Only an exact "asc" gives 0; "desc", any other text and a missing dir all give
                ' 1.
                Return If(dir <> "asc", 1, 0)
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal field As String, ByVal direction As String)
            Me.field = field
            Me.dir = direction

        End Sub
    End Class

    Public Sub New()
        ' The list is created here so BindSort can append to it without a null check.
        Me.Sort = New List(Of SortInfo)
    End Sub
    Public Property Sort As List(Of SortInfo)
    Public Property Skip As Nullable(Of Integer)
    Public Property Take As Nullable(Of Integer)
    Public Property Page As Nullable(Of Integer)
    Public Property PageIndex As Nullable(Of Integer)
    Public Property SearchTerm As String
End Class

Public Class PageAndSortInfoModelBinder
    Inherits DefaultModelBinder

    Private BindingContext As ModelBindingContext

    Private Shared Sub BindProperties(ByVal provider As IValueProvider, ByVal info As PageAndSortInfo)
        info.SearchTerm = GetValue(Of String)(provider, "searchTerm")
        info.Skip = GetValue(Of Nullable(Of Integer))(provider, "skip")
        info.Take = GetValue(Of Nullable(Of Integer))(provider, "take")
        info.Page = GetValue(Of Nullable(Of Integer))(provider, "page")
        info.PageIndex = GetValue(Of Nullable(Of Integer))(provider, "pageindex")
    End Sub

    Private Shared Sub BindSort(ByVal provider As IValueProvider, ByVal info As PageAndSortInfo)
        Const MAX_SORT_LIMIT As Integer = 100
        Dim i As Integer = 0

        ' Reads sort[0][field] and sort[0][dir], then sort[1], and so on, stopping at the first
        ' index that has no field; a missing dir is stored as Nothing. The test runs after the
        ' increment, so indices 0 to 100 are read and at most 101 entries are added.
        Do
            Dim field As String = GetValue(Of String)(provider, String.Format("sort[{0}][field]", i))
            Dim dir As String = GetValue(Of String)(provider, String.Format("sort[{0}][dir]", i))

            If field Is Nothing Then
                Exit Do
            End If

            info.Sort.Add(New PageAndSortInfo.SortInfo() With {
                 .field = field,
                 .dir = dir
             })

            i += 1
        Loop While i <= MAX_SORT_LIMIT
    End Sub

    Protected Shared Function GetValue(Of T)(ByVal provider As IValueProvider, ByVal key As String) As T
        Dim result As ValueProviderResult = provider.GetValue(key)

        If result Is Nothing Then
            Return Nothing
        End If

        ' A value that cannot become T, such as "abc" for an integer, makes ConvertTo raise an
        ' exception.
        Return CType(result.ConvertTo(GetType(T)), T)
    End Function

    Public Overrides Function BindModel(ByVal controllerContext As ControllerContext, ByVal bindingContext As ModelBindingContext) As Object
        Dim info As PageAndSortInfo = New PageAndSortInfo()
        Dim provider As IValueProvider = controllerContext.Controller.ValueProvider

        BindProperties(provider, info)
        BindSort(provider, info)

        Return info
    End Function

    Public Shared Function Bind(ByVal provider As IValueProvider, Optional info As PageAndSortInfo = Nothing) As PageAndSortInfo
        ' A supplied object keeps its existing sort entries, and new ones are appended after them.
        info = If(info, New PageAndSortInfo())
        BindProperties(provider, info)
        BindSort(provider, info)

        Return info
    End Function
End Class
