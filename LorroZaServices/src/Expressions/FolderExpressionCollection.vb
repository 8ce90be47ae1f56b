' Serializable list of folders with their expressions, each element written under the item name
' Folder. One constructor copies an existing sequence into the list.
Imports System.Runtime.Serialization

Namespace Expressions
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Folder")>
	Public NotInheritable Class FolderExpressionCollection
		Inherits List(Of FolderExpressionDTO)

		Public Sub New()

		End Sub

		Public Sub New(items As IEnumerable(Of FolderExpressionDTO))
			MyBase.New(items)
		End Sub
	End Class
End Namespace
