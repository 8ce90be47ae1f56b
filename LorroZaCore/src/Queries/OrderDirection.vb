Namespace Queries
	
	''' <summary>
	''' Represents the order direction values for sort columns.
	''' </summary>
	Public Enum OrderDirection
		''' <summary>
		''' Implicit values make Ascending zero, which is the default for an unset direction.
		''' </summary>
		Ascending
		Descending
	End Enum

End Namespace
