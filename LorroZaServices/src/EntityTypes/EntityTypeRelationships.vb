' Data contract returned by GetRelationships that groups an entity type's related types into
' parent, child and available node collections.
Imports System.Runtime.Serialization

Namespace EntityTypes

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class EntityTypeRelationships

		<DataMember()>
		Public Property Parents As EntityTypeNodeCollection

		<DataMember()>
		Public Property Children As EntityTypeNodeCollection

		<DataMember()>
		Public Property Available As EntityTypeNodeCollection

	End Class

End Namespace
