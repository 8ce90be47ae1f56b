' Links a folder to an expression. ExpressionID is nullable, so an assignment can carry no
' expression.
Imports System.Runtime.Serialization

Namespace Expressions
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ExpressionAssignmentDTO
		<DataMember> Public Property FolderID As Int32
		<DataMember> Public Property ExpressionID As Guid?
	End Class
End Namespace
