Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports System.Runtime.Serialization

Namespace Resources
	
	''' <summary>
	''' The serializer does not run constructors or initializers. If ResourceIDs is absent from the
	''' message, it is Nothing rather than empty.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class DeleteRequest

		''' <summary>
		'''  An enumeration of the IDs of the resources to be deleted.
		''' </summary>
		<DataMember()> _
		Public Property ResourceIDs() As New GuidCollection()

		''' <summary>
		'''  Creates a new request instance.
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		'''  Creates a new request instance and initializes the collection of resource IDs.
		''' </summary>
		Public Sub New(ByVal  ids as IEnumerable(Of Guid))
			' The property initializer runs before this body, so the IDs go into an existing
			' collection.
			ResourceIDs.AddRange(ids)
		End Sub

	End Class


End Namespace
