Namespace DataLoader

	''' <summary>
	''' Represents the state of the DataLoader
	''' </summary>
	Public Enum DataLoaderStatus

		''' <summary>
		''' The DataLoader is currently running
		''' </summary>
		Running

		''' <summary>
		''' The DataLoader completed the last execution without warnings or exceptions.
		''' </summary>
		Success

		''' <summary>
		''' The DataLoader finished the last execution with warnings.
		''' </summary>
		Warnings

		''' <summary>
		''' The DataLoader finished the last execution with exceptions.
		''' </summary>
		Exception

	End Enum

End Namespace
