' Carries a process for the UI: ProcessNodeUIO plus entity type, active flag and its statuses,
' which start as an empty collection, along with a list type of processes.
Imports LorroZa.Services

Namespace Process

	Public NotInheritable Class ProcessUIO
		Inherits ProcessNodeUIO

		Public Property EntityTypeId() As System.Nullable(Of Integer)
		Public Property EntityTypeName() As String
		Public Property IsActive() As Boolean
		Public Property Statuses() As ProcessStatusCollectionUIO = New ProcessStatusCollectionUIO

	End Class

	Public NotInheritable Class ProcessCollectionUIO
		Inherits List(Of ProcessUIO)

	End Class

End Namespace
