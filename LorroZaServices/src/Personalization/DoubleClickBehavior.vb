Namespace Personalization

	''' <summary>
	''' What should happen if the user clicks twice
	''' </summary>
	Public Enum DoubleClickBehavior

		''' <summary>
		''' We should open it in explorer
		''' </summary>
		Explorer

		''' <summary>
		''' Open a new window
		''' </summary>
		NewWindow

	End Enum

End Namespace
