Namespace Rules

	''' <summary>
	''' The answer to a file form's submit: the ID and name of the file created or modified,
	''' mapped by name from the service's FileResponse.
	''' </summary>
	Public NotInheritable Class FileResponseUIO : Inherits SubmitResponseUIO

		Public Property FileID As Integer
		Public Property FileName As String

	End Class

End Namespace
