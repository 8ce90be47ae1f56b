' Serializable list of folder expression entries whose items serialize under the element name
' Folder, and which can be created empty or from an enumerable.
Imports System.Runtime.Serialization

Namespace Tags

	<CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Folder")>
	Public NotInheritable Class FolderExpressionCollection
		Inherits List(Of FolderExpressionDTO)

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(items As IEnumerable(Of FolderExpressionDTO))
			MyBase.New(items)
		End Sub

	End Class

End Namespace
