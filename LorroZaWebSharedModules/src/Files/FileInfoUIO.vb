Namespace Files

	''' <summary>
	''' A file as the browser lists it, mapped by name from the service's FileInfoDTO.
	''' </summary>
	Public NotInheritable Class FileInfoUIO

		Public Property ID As Integer
		Public Property Name As String
		Public Property Extension As String
		Public Property Size As Long
		Public Property DocumentType As DocumentTypes.DocumentTypeUIO

	End Class

End Namespace
