' Serializable row describing one folder, its place in a hierarchy via ParentID and HasChildren,
' and the expression assigned to it.
Imports System.Runtime.Serialization

Namespace Tags

	''' <summary>
	''' Represents an Expression assigned to a folder
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class FolderExpressionDTO

		<DataMember()>
		Public Property ParentID As Integer?

		<DataMember()>
		Public Property FolderID As Integer

		<DataMember()>
		Public Property FolderIcon As String

		<DataMember()>
		Public Property FolderName As String

		<DataMember()>
		Public Property HasChildren As Boolean

		<DataMember()>
		Public Property IsTab As Boolean

		''' <summary>
		''' Nullable, so a folder that has no assigned expression can still be represented.
		''' </summary>
		<DataMember()>
		Public Property ExpressionID As Guid?

		<DataMember()>
		Public Property ExpressionName As String

	End Class

End Namespace
