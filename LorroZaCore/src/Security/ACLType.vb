Namespace Security

	''' <summary>
	''' Represents different security contexts in Ghost. The value indicates
	''' the kind of object the context applies to.
	''' </summary>
	Public Enum ACLType
		''' <summary>
		''' Values are explicit. Entity is zero and is therefore the default value.
		''' </summary>
		Entity = 0
		EntityType = 1
		Exclusive = 2
		Security = 3
	End Enum

End Namespace
