' Describes one folder in a tree, together with the expression assigned to it, if there is one.
Imports System.Runtime.Serialization

Namespace Expressions
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class FolderExpressionDTO

		''' <summary>
		''' Nullable, so a folder can have no parent ID. HasChildren and IsTab add tree and tab
		''' information.
		''' </summary>
		<DataMember()> Public Property ParentID As System.Nullable(Of Int32)
		<DataMember()> Public Property FolderID As Int32
		<DataMember()> Public Property FolderIcon As String
		<DataMember()> Public Property FolderName As String
		<DataMember()> Public Property HasChildren As Boolean
		<DataMember()> Public Property IsTab As Boolean
		''' <summary>
		''' Nullable, so a folder can come back with no expression assigned.
		''' </summary>
		<DataMember()> Public Property ExpressionID As System.Nullable(Of Guid)
		<DataMember()> Public Property ExpressionName As String
	End Class
End Namespace
