Namespace Security

	''' <summary>
	''' Represents the different types of identities within Ghost.
	''' </summary>
	Public Enum IdentityType
		''' <summary>
		''' Values are implicit from zero, so User is the default and reordering members renumbers
		''' the rest.
		''' </summary>
		[User]
		[Group]
		[Everyone]
		[Administrators]
		[SystemAdministrators]
	End Enum

End Namespace
