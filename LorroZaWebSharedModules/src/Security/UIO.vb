' Security transfer types serialized with Newtonsoft.Json: an ACL of ACEs, identity search results
' and privilege and permission data for a securable. Only AclUIO carries serialization attributes.
Imports Newtonsoft.Json

Namespace Security

	Public Class AceCollectionUIO : Inherits List(Of AceUIO)
	End Class

	Public Class AclUIO

		Public Property Type As AclType
		Public Property Aces As AceCollectionUIO = New AceCollectionUIO
		''' <summary>
		''' JsonIgnore keeps InheritedAces and SecurableID out of serialized output, and Newtonsoft
		''' will not set them when deserializing, so they exist only on the server side.
		''' </summary>
		<JsonIgnore>
		Public Property InheritedAces As AceCollectionUIO = New AceCollectionUIO
		<JsonIgnore>
		Public Property SecurableID As Integer?

	End Class

	Public NotInheritable Class IdentityResultsUIO

		''' <summary>
		''' Count is its own property, not the length of Identities, so the two can differ.
		''' </summary>
		Public Property Count As Long
		Public Property Identities As IdentityResultListUIO = New IdentityResultListUIO

	End Class

	Public NotInheritable Class IdentityResultUIO

		Public Property IdentityId As Integer
		Public Property IdentityName As String
		Public Property DisplayName As String

	End Class

	Public NotInheritable Class IdentityResultListUIO : Inherits List(Of IdentityResultUIO)
	End Class

	Public NotInheritable Class PermissionCollectionUIO : Inherits List(Of PermissionUIO)
	End Class

	Public Class PrivilegeUIO

		Public Property Allow As Integer
		Public Property Deny As Integer

	End Class

	Public NotInheritable Class SecurityUIO

		Public Property IsViewable As Boolean
		Public Property IsEditable As Boolean
		Public Property IsCascadeAllowed As Boolean
		Public Property ACL As AclUIO
		Public Property Permissions As PermissionCollectionUIO

	End Class

End Namespace
