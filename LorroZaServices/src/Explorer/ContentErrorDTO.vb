' Holds a numeric error code and message as a data contract, so a failure can travel back with a
' result.
Imports System.Runtime.Serialization

Namespace Explorer
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ContentErrorDTO
		<DataMember()> Public Property Code As Integer
		<DataMember()> Public Property Message As String

	End Class
End Namespace
