Namespace Files

	''' <summary>
	''' The types of error values to pass to ThrowError.
	''' </summary>
	Public Enum FileRepositoryError
		''' <summary>
		''' An unknown error occured.
		''' </summary>
		Unknown

		''' <summary>
		''' The project file storage configuration parameter is incorrect.
		''' </summary>
		FilesPerFolderInvalid

		''' <summary>
		''' The project configuration specifies a repository path that exists
		''' but is not intended to contain project files.
		''' </summary>
		RootPathNotConfigured

		''' <summary>
		''' The configured repository root path does not exist.
		''' </summary>
		RootPathNotFound

		''' <summary>
		''' The repository root path was found but Ghost lacks permission to create
		''' a new repository.
		''' </summary>
		RootPathNotWritable

		''' <summary>
		''' The extension configuration parameter specified an extension prefix
		''' that does not appear to match the continuation value.
		''' </summary>
		ExtensionMismatch
	End Enum

End Namespace
