' Serializable data contracts that pair a process ID and name with a decision ID and name, plus a
' list type whose entries serialize under the element name Decision.
Imports System.Runtime.Serialization

Namespace Processes
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class DecisionReferenceDTO
		<DataMember()>
		Public Property ProcessID As Integer

		<DataMember()>
		Public Property ProcessName As String

		<DataMember()>
		Public Property DecisionID As Integer

		<DataMember()>
		Public Property DecisionName As String
	End Class

	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services",
		ItemName:="Decision")>
	Public NotInheritable Class DecisionReferenceCollection
		Inherits List(Of DecisionReferenceDTO)

		''' <summary>
		''' Copies the given sequence into the list, and a null sequence throws as it does for List.
		''' </summary>
		Public Sub New(items As IEnumerable(Of DecisionReferenceDTO))
			MyBase.New(items)
		End Sub

		Public Sub New()
			MyBase.New
		End Sub
	End Class
End Namespace
