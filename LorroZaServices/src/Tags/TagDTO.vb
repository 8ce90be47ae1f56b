' Defines the serializable data contract for a tag and its audit fields.
Imports System
Imports System.Runtime.Serialization

Namespace Tags
#Region " TagDTO "

	''' <summary>Stores a tag in the system.</summary>
	<DataContract(Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class TagDTO

#Region " Properties "

		''' <summary>
		''' ID and both dates are nullable, so a tag can be sent with them left unset.
		''' </summary>
		<DataMember> _
		Public Property ID As Guid?

		<DataMember> _
		Public Property Name As String

		<DataMember> _
		Public Property Description As String

		<DataMember> _
		Public Property CreatedBy As String

		<DataMember> _
		Public Property CreatedDate As DateTime?

		<DataMember> _
		Public Property ChangedBy As String

		<DataMember> _
		Public Property ChangedDate As DateTime?

#End Region

	End Class

#End Region

End Namespace
