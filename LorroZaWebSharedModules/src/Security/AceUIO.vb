Namespace Security

	''' <summary>
	''' One access control entry as the browser sees it: the identity (ID, Name) and its allowed
	''' and denied permission bits. MappingRegistrar maps it to and from the service's ACE_DTO.
	''' </summary>
	Public Class AceUIO
		Inherits PrivilegeUIO

		Public Property ID As Integer
		Public Property Name As String

	End Class

End Namespace
