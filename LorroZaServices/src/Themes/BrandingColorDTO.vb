' Defines the data contract for one branding color and a string-keyed dictionary of them. Both are
' serialized under the shared service namespace.
Imports System.Collections.Generic
Imports System.Runtime.Serialization

Namespace Themes
#Region " BrandingColorDTO "

	''' <summary>Stores a branding color field in the system.</summary>
	''' <seealso cref="BrandingColorCollection" />
	<DataContract(Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class BrandingColorDTO

#Region " Properties "

		<DataMember> _
		Public Property ID As String

		<DataMember> _
		Public Property Category As String

		<DataMember> _
		Public Property Name As String

		<DataMember> _
		Public Property Description As String

		''' <summary>
		''' Value is a plain String. No color format is enforced here.
		''' </summary>
		<DataMember> _
		Public Property Value As String

#End Region

	End Class

#End Region

#Region " BrandingColorCollection "

	''' <summary>
	''' Each dictionary entry serializes under the item name Color. The keys are whatever the code
	''' filling the collection supplies.
	''' </summary>
	<CollectionDataContract(ItemName:="Color", Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class BrandingColorCollection
		Inherits Dictionary(Of String, BrandingColorDTO)
	End Class

#End Region

End Namespace
