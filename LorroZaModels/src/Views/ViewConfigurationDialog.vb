' Base for view configuration dialogs. It keeps a view state id, resolves the view state from it
' on first use, and exchanges settings with the client as a string in Data.
Imports System.Web.Script.Serialization
Imports Sydatra
Imports LorroZa.Core
Imports LorroZa.Services.Views

Namespace Views
    Public MustInherit Class ViewConfigurationDialog

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Populate runs after ViewStateId is set, so overrides may read ViewState; the
        ''' parameterless constructor does not call it.
        ''' </summary>
        Public Sub New(state As ViewStateModel)
            Me.ViewStateId = state.ViewStateId
            Populate()
        End Sub


#Region "properties"

        Private _viewState As ViewStateModel = Nothing
        Public Property ViewStateId As String
        Protected ReadOnly Property ViewState As ViewStateModel
            Get
                EnsureViewState()
                Return _viewState
            End Get
        End Property
        Public Property Data As String

#End Region

#Region "population"

        Private Sub EnsureViewState()
            If _viewState Is Nothing Then
                _viewState = New ViewStateModel(New ViewStateId(Me.ViewStateId).GetViewState)
            End If
        End Sub
        Protected Overridable Sub Populate()
            ' purposefully vacant
        End Sub

#End Region

    End Class
End Namespace
