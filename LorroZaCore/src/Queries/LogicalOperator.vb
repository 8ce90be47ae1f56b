Namespace Queries
	
	''' <summary>
	''' Represents the behavior of the logical operator in relation
	''' to adjacent filters.
	''' </summary>
	Public Enum LogicalOperator
		''' <summary>
		''' Treats the in-line filter as an inclusion filter.
		''' </summary>
		[AND] = 1

		''' <summary>
		''' Treats the in-line filter as an exclusion filter.
		''' </summary>
		[OR] = 2
	End Enum

End Namespace
