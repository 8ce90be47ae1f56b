Namespace Security

	''' <summary>
	''' One permission of an ACL type, mapped by name from the service's PermissionDTO.
	''' </summary>
	Public Class PermissionUIO

		Public Property Name As String
		Public Property Value As Integer
		Public Property IsBasic As Boolean

	End Class

End Namespace
