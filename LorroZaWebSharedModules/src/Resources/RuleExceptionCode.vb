Namespace Resources

	''' <summary>
	''' Error codes of the resource file service that the resource cache tells apart.
	''' DataAccessException is the code answered for a path that holds no file (the server's
	''' ServiceError.ResourceFileNotFound), which the cache turns into a not-found.
	''' </summary>
	Public Enum RuleExceptionCode
		DataAccessException = 53
	End Enum

End Namespace
