Namespace Queries
	
	''' <summary>
	''' Client implementations of the FunctionColumn class can implement this
	''' interface to calculate the value of the function arguments prior to 
	''' updating the database.
	''' </summary>
	Public Interface IAutoValueProvider

		''' <summary>
		''' Gets the value of the auto function to apply. The provider is responsible
		''' for caching values if necessary.
		''' </summary>
		Function GetValue() As Object

	End Interface

End Namespace
