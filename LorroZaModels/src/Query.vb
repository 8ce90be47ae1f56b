' Holds ad hoc query filters and offers static helpers that turn a view into its view state id
' string or a ViewInfo. A view can be given by custom id or by numeric id. The custom-id helpers
' load the view first and return Nothing when no view matches, while the numeric overload builds
' the state id without any lookup.
Imports Sydatra.Client.Environment
Imports LorroZa.Client.Shared
Imports LorroZa.Models.Framework
Imports LorroZa.Core.Queries
Imports Sydatra.Data.Entities
Imports LorroZa.Models.Views
Imports LorroZa.Client.Persistence

Public Class AdHocQuery

#Region "Constructor"

    Public Sub New()
        ' Filters and both of its lists start empty rather than Nothing, so callers can add
        ' entries directly.
        Me.Filters = New AdHocFilters
    End Sub

    Public Property Filters As AdHocFilters

    Public Class AdHocFilters
        Public Sub New()
            Me.Context = New List(Of ContextFilterModel)
            Me.Column = New List(Of LorroZa.Models.Views.FilterModel)
        End Sub

        Public Property Context As List(Of ContextFilterModel)

        Public Property Column As List(Of LorroZa.Models.Views.FilterModel)
    End Class

#End Region

End Class

Public Class QueryUtility

    Public Shared Function GetViewStateId(ByVal viewCustomId As String) As String
        Dim view As Core.Queries.View = ElementWithCustomId(Of Core.Queries.View, Integer).Load(viewCustomId)
        Dim state As ViewStateId = Nothing
        Dim id As String = Nothing

        If view Is Nothing = False Then
            ' Uses the constructor without the editor flag, unlike the other two helpers.
            state = New ViewStateId(view.Id)

            If state Is Nothing = False Then
                id = state.GetId
            End If
        End If

        Return id
    End Function

    ''' <summary>
    ''' No view is loaded here; the id comes from ViewStateId alone.
    ''' </summary>
    Public Shared Function GetViewStateId(ByVal viewId As Integer, Optional isEditor As Boolean = False) As String
        Dim state As New ViewStateId(viewId, isEditor)
        Dim id As String = Nothing

        If state Is Nothing = False Then
            id = state.GetId
        End If

        Return id
    End Function

    Public Shared Function GetViewInfo(ByVal viewCustomId As String, Optional isEditor As Boolean = False) As ViewInfo
        Dim view As Core.Queries.View = ElementWithCustomId(Of Core.Queries.View, Integer).Load(viewCustomId)
        Dim state As ViewStateId = Nothing
        Dim info As ViewInfo = Nothing

        If view Is Nothing = False Then
            state = New ViewStateId(view.Id, isEditor)

            If state Is Nothing = False Then
                info = New ViewInfo
                info.ViewStateId = state.GetId
                info.Name = view.Name
                info.ViewId = view.Id
            End If
        End If

        Return info
    End Function

    ''' <summary>
    ''' Result of GetViewInfo, pairing the view's name and numeric id with its state id string.
    ''' </summary>
    Public Class ViewInfo
        Public Property Name As String

        Public Property ViewStateId As String

        Public Property ViewId As Integer
    End Class
End Class
