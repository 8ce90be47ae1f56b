' Defines the data contract for a custom color that has separate dark and light values. It also
' defines a list type for sending many such colors.
Imports System.Collections.Generic
Imports System.Runtime.Serialization

Namespace Themes
#Region " CustomColorDTO "

	''' <summary>Stores the color scheme fields for a custom color in the system.</summary>
	''' <seealso cref="CustomColorCollection" />
	<DataContract(Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class CustomColorDTO

#Region " Properties "

		<DataMember> _
		Public Property ID As String

		<DataMember> _
		Public Property Name As String

		<DataMember> _
		Public Property Description As String

		<DataMember> _
		Public Property DarkValue As String

		''' <summary>
		''' The dark and light values are Strings, with no format checked here.
		''' </summary>
		<DataMember> _
		Public Property LightValue As String

		''' <summary>
		''' UniqueName has no DataMember attribute, so it is not serialized. It is derived on each
		''' read, so "Ocean" gives "Custom Ocean". If Name is Nothing, it gives "Custom ".
		''' </summary>
		Public ReadOnly Property UniqueName As String
			Get
				Return "Custom " & Name
			End Get
		End Property

#End Region

	End Class

#End Region

#Region " CustomColorCollection "

	''' <summary>
	''' As a List, the collection keeps order and allows duplicate IDs.
	''' </summary>
	<CollectionDataContract(ItemName:="Color", Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class CustomColorCollection
		Inherits List(Of CustomColorDTO)
	End Class

#End Region

End Namespace
