Namespace Queries

	''' <summary>
	''' Represents the types of query functions that can be expressed in the Ghost
	''' query XML. 
	''' </summary>
	Public Enum QueryFunctionType
		''' <summary>
		''' Scalar follows implicitly as 2, and zero is not a member.
		''' </summary>
		Aggregate = 1
		Scalar
	End Enum

End Namespace
