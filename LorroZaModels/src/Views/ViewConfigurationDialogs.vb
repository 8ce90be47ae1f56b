Imports System.Web.Script.Serialization
Imports Sydatra.Client.Serialization
Imports Sydatra.Core.Internals
Imports LorroZa.Core
Imports LorroZa.Services.Views

Namespace Views

    Public Class ViewDesignFiltersDialog
        Inherits ViewConfigurationDialog

        Public Sub New()
        End Sub
        Public Sub New(state As ViewStateModel)
            MyBase.New(state)
        End Sub

        ''' <summary>
        ''' Data holds the conditions as JSON. Save decodes it as a List(Of ConditionModel), so the
        ''' shape must stay compatible.
        ''' </summary>
        Protected Overrides Sub Populate()

            ' form condition
            Dim conditions = Me.ViewState.GetDesignFilters

            ' set data
            Me.Data = JsonNet.Encode(conditions)

        End Sub
        ''' <summary>
        ''' Data must be set before calling. The decoded root condition replaces the design filters as a
        ''' whole, then the state is persisted.
        ''' </summary>
        Public Sub Save()

            ' decode data
            Dim conditions = JsonNet.Decode(Of ConditionModel)(Me.Data)

            ' set conditions
            Me.ViewState.SetDesignFilters(conditions)

            ' save viewstate
            Me.ViewState.Save()

        End Sub
    End Class

    Public Class ViewBoundsFiltersDialog
        Inherits ViewConfigurationDialog

        Public Sub New()
        End Sub
        Public Sub New(state As ViewStateModel)
            MyBase.New(state)
        End Sub

        Protected Overrides Sub Populate()

            ' form condition
            Dim conditions = Me.ViewState.GetBoundsFilters

            ' set data
            Me.Data = JsonNet.Encode(conditions)

        End Sub
        ''' <summary>
        ''' Same contract as the design filters, applied to the bounds filters.
        ''' </summary>
        Public Sub Save()
            ' decode data
            Dim conditions = JsonNet.Decode(Of ConditionModel)(Me.Data)

            ' set conditions
            Me.ViewState.SetBoundsFilters(conditions)

            ' save viewstate
            Me.ViewState.Save()

        End Sub
    End Class

    Public Class ViewBoundsColumnsDialog
        Inherits ViewConfigurationDialog

        Public Sub New()
        End Sub
        Public Sub New(state As ViewStateModel)
            MyBase.New(state)
        End Sub

        ''' <summary>
        ''' Each column is flattened with ToDictionary. Save reads Data back as
        ''' ViewBoundsColumnModel, and JavaScriptSerializer ignores any keys that do not match its
        ''' properties.
        ''' </summary>
        Protected Overrides Sub Populate()

            ' generate serializer
            Dim serializer = New JavaScriptSerializer()

            ' determine bounds columns
            Dim columns = Me.ViewState.GetBoundsColumns

            ' set data
            Me.Data = serializer.Serialize(
                columns.Select(Function(item) item.ToDictionary).ToList
            )

        End Sub
        ''' <summary>
        ''' Columns are passed here as objects, unlike the dictionary form stored in Data.
        ''' </summary>
        Public Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"viewStateId", Me.ViewStateId},
                {"columns", Me.ViewState.GetBoundsColumns},
                {"isAnchorable", Me.ViewState.IsAnchorable}
            }
        End Function
        Public Sub Save()

            ' get result set columns
            Dim serializer = New JavaScriptSerializer()
            ' JavaScriptSerializer throws on a null Data rather than returning an empty list.
            Dim columns = serializer.Deserialize(Of List(Of ViewBoundsColumnModel))(Data)

            ' set columns
            Me.ViewState.SetBoundsColumns(columns)

            ' save viewstate
            Me.ViewState.Save()

        End Sub

    End Class


End Namespace
