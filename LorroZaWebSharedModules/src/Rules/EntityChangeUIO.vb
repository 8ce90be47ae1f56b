' Describes changed entities for the UI, each with id, name, icon and entity and explorer flags,
' gathered in a list type.
Namespace Rules

	Public NotInheritable Class EntityChangeUIO
		Public Property Id() As Integer
		Public Property Name() As String
		Public Property Icon() As String
		Public Property IsEntity() As Boolean
		Public Property IsExplorer() As Boolean
	End Class

	Public NotInheritable Class EntityChangesUIO
		Inherits List(Of EntityChangeUIO)
	End Class

End Namespace
