' Builds typed sort descriptors from client sort requests and snapshots view permissions into
' plain flags. A small container carries a context filter's identifier and its parameters.
Imports Sydatra.Data
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Core.Entities
Imports LorroZa.Core.Queries
Imports System.Web

Public Class SearchHelper

    Public Shared Function GetOrder(Of T, E)(ByVal info As PageAndSortInfo) As IList(Of T)
        Dim order As List(Of T) = New List(Of T)

        For Each sortModel As PageAndSortInfo.SortInfo In info.Sort
            ' Each sort entry's field name is parsed case-insensitively into enum E. T is then
            ' built from that value plus True when direction is 0. Output order follows the
            ' request order, and an unknown field name makes Enum.Parse throw.
            order.Add(Activator.CreateInstance(GetType(T), New Object() {[Enum].Parse(GetType(E), sortModel.field, True), sortModel.direction = 0}, Nothing))
        Next

        Return order
    End Function

End Class


Public Class ViewSettings
    Property AllowAnchor As Boolean
    Property IsUserView As Boolean
    Property IsOwnedByUser As Boolean
    Property HasSourceView As Boolean
    Property IsEditor As Boolean

    Public Sub New(ByVal viewState As ViewState)
        AllowAnchor = viewState.CanEditEntTypeTargets OrElse viewState.CanEditDocTypeTargets
        IsOwnedByUser = viewState.View.IsOwner
        IsUserView = viewState.View.Type = ViewType.User
        HasSourceView = viewState.View.Source IsNot Nothing
        IsEditor = viewState.IsEditor
    End Sub
End Class

Public Class ContextFilterModel
    Public Property ID As String
    Public Property Params As New Dictionary(Of String, Object)
End Class
