' Query filter operators whose values are copied from OperatorFlags, so any operator can be tested
' with And against that enum's compound masks.
Namespace Queries
	
	Public Enum FilterOperator
		None = OperatorFlags.None
		EQ = OperatorFlags.EQ
		NE = OperatorFlags.NE
		GE = OperatorFlags.GE
		GT = OperatorFlags.GT
		LE = OperatorFlags.LE
		LT = OperatorFlags.LT
        Contains = OperatorFlags.Contains
        NotContains = OperatorFlags.NotContains
		StartsWith = OperatorFlags.StartsWith
        NotStartsWith = OperatorFlags.NotStartsWith
		EndsWith = OperatorFlags.EndsWith
        NotEndsWith = OperatorFlags.NotEndsWith
		HasTag = OperatorFlags.HasTag
        NotHasTag = OperatorFlags.NotHasTag
        InList = OperatorFlags.InList
        NotInList = OperatorFlags.NotInList
		IsNull = OperatorFlags.IsNull
		NotNull = OperatorFlags.NotNull
		' Other names that the callers use.
		[Like] = Contains
		''' <summary>
		''' Equals and EQ are both 1.
		''' </summary>
		[Equals] = EQ

		' Operators that take no value.
		EmptyOperators = OperatorFlags.NullOps
	End Enum

End Namespace
