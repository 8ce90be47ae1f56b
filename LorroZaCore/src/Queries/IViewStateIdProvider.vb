Namespace Queries
	
	''' <summary>
	''' Defines the interface to the querying client that supplies the
	''' ID for filtering the view and display columns. The IViewState
	''' uses this to load the filter on the client.
	''' </summary>
	Public Interface IViewStateIdProvider

		''' <summary>
		''' Gets the ID of the view state.
		''' </summary>
		Function GetId() As String

		''' <summary>
		''' Whether the view state is the one for editing the view.
		''' </summary>
		ReadOnly Property IsEditor As Boolean

	End Interface

End Namespace
