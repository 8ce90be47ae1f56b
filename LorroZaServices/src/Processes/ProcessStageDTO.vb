Imports System.Runtime.Serialization

Namespace Processes
	''' <summary>
	''' Defines a stage node for a process.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ProcessStageDTO
		Inherits ProcessNodeDTO

		''' <summary>
		''' The entity type ID this stage uses.
		''' </summary>
		<DataMember()>
		Public Property EntityTypeID As Integer
	End Class

	''' <summary>
	''' A collection of stages.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services",
		ItemName:="Stage")>
	Public NotInheritable Class ProcessStageCollection
		Inherits List(Of ProcessStageDTO)
	End Class
End Namespace
