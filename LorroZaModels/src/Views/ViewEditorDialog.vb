' Opens a view for editing. It resolves the view state either from a view id or custom id string
' or from a state that is passed in, and builds an editor-configured menu for that state.
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Queries

Namespace Views

	Public Class ViewEditorDialog

#Region " Constructors "

		Public Sub New(ByVal viewId As String)
			ViewState = GetViewState(viewId)
			ViewStateId = ViewState.ViewStateId
			Menu = New Views.ViewMenu(ViewState, Views.ViewMenu.Configurations.ViewEditor)
		End Sub

		Public Sub New(ByVal state As ViewState)
			ViewState = state
			ViewStateId = state.ViewStateId
			Menu = New Views.ViewMenu(state, ViewMenu.Configurations.ViewEditor)
		End Sub

#End Region

#Region " Properties "

		Public Property ViewStateId As String

		Protected Property ViewState As ViewState

		Public Property Menu As ViewMenu

#End Region

#Region " Methods "

		Private Function GetViewState(ByVal viewId As String) As ViewState

			Dim loaded As Core.Queries.View = Nothing

			' A numeric string such as "42" is treated as the view's numeric id. Any other string
			' is looked up as a custom id.
			If Integer.TryParse(viewId, Nothing) Then
				loaded = Core.Queries.View.Load(CInt(viewId))
			Else
				loaded = Sydatra.Data.Entities.ElementWithCustomId(Of Core.Queries.View, Integer).Load(viewId)
			End If

			' The state is built from a ViewStateId over the loaded view's numeric id with the
			' flag set to True.
			Return loaded.GetState(New ViewStateId(loaded.Id, True))

		End Function

#End Region

	End Class

End Namespace
