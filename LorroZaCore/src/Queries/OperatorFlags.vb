Namespace Queries
	
	''' <summary>
	''' Defines the boolean tests supported in the Ghost business layer.
	''' These tests can apply to columns and are subsequently translated
	''' by Ghost into the predicates expression or used by active user
	''' filters within Ghost clients.
	''' </summary>
	<Flags()> _
	Public Enum OperatorFlags
		None = 0
		EQ = 2 ^ 0
		NE = 2 ^ 1
		GE = 2 ^ 2
		GT = 2 ^ 3
		LE = 2 ^ 4
		LT = 2 ^ 5
		IsNull = 2 ^ 6
		NotNull = 2 ^ 7
		StartsWith = 2 ^ 8
		EndsWith = 2 ^ 9
		Contains = 2 ^ 10
		NotStartsWith = 2 ^ 12
		NotEndsWith = 2 ^ 13
		NotContains = 2 ^ 14
		''' <summary>
		''' HasTag uses bit 11, which sits between Contains and NotStartsWith, and NotHasTag uses
		''' bit 15.
		''' </summary>
		HasTag = 2 ^ 11
		NotHasTag = 2 ^ 15
        InList = 2 ^ 16
        NotInList = 2 ^ 17

		' compound flags
		LikeOps = StartsWith Or NotStartsWith Or EndsWith Or NotEndsWith Or Contains Or NotContains
		ListOps = InList Or NotInList
		NullOps = IsNull Or NotNull
		TagOps = HasTag Or NotHasTag
		''' <summary>
		''' For example, EQ through LT give 63, and NullOps adds 64 + 128, so NumberOps is 255.
		''' </summary>
		NumberOps = EQ Or NE Or GE Or LE Or GT Or LT Or NullOps
		StringOps = EQ Or NE Or LikeOps Or NullOps
	End Enum

End Namespace
