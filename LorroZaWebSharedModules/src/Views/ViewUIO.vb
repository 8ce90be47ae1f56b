Namespace Views

	''' <summary>
	''' A view offered to the client in the framework data, mapped by name from the framework
	''' service's ViewDTO.
	''' </summary>
	Public Class ViewUIO

		Public Property ID As Integer
		Public Property Name As String
		Public Property Description As String

	End Class

End Namespace
