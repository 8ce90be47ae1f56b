' Holds the settings a view finder dialog needs for one view state. The second constructor copies
' the state and its id, stores the search URL, takes the group and expand flags from the state,
' and uses the default query page size. TextOnly stays False unless it is set.
Imports LorroZa.Core.Queries

Namespace Views

	Public Class ViewFinderDialogBase

#Region " Constructors "

		Public Sub New()

		End Sub

		Public Sub New(ByVal state As ViewStateModel, ByVal url As String)
			ViewState = state.ViewState
			ViewStateId = state.ViewStateId
			SearchUrl = url
			ShowGroup = ViewState.IsEntTypeTargetable
			Expandable = ViewState.IsExpandable
			PageSize = Query.DefaultPageSize
		End Sub

#End Region

#Region " Properties "

		Protected Property ViewState As ViewState

		Public Property ViewStateId As String

		Public Property SearchUrl As String

		Public Property ShowGroup As Boolean

		Public Property Expandable As Boolean

		Public Property TextOnly As Boolean

		Public Property PageSize As Integer

#End Region

#Region " Methods "

		''' <summary>
		''' Numbers the palette's anchor nodes from zero in order, so three nodes give the keys 0, 1
		''' and 2. A missing anchor yields an empty dictionary.
		''' </summary>
		Public Function GetAnchorNodes() As Dictionary(Of Integer, String)

			GetAnchorNodes = New Dictionary(Of Integer, String)
			Dim index = 0

			Dim anchor = ViewState.LoadPalette().Anchor

			If anchor IsNot Nothing Then
				For Each node In anchor
					GetAnchorNodes.Add(index, node.Name)
					index = index + 1
				Next
			End If

		End Function

#End Region

	End Class

End Namespace
