Imports System.Runtime.Serialization

Namespace Files

	''' <summary>
	''' Filter file results based on their ID. 
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ID")>
	Public NotInheritable Class FileIDCollection
		Inherits List(Of Integer)

		''' <summary>
		''' Declaring New(items) drops the implicit parameterless constructor that deserialization
		''' requires, so this one stays explicit.
		''' </summary>
		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(items As IEnumerable(Of Integer))
			MyBase.New(items)
		End Sub

	End Class

End Namespace
