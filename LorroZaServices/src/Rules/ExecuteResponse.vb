' Extends the script response contract with a string-keyed dictionary of context values returned
' from rule execution.
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Rules

	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class ExecuteResponse
		Inherits ScriptResponse

		''' <summary>
		''' Starts as an empty collection for instances created with New.
		''' </summary>
		<DataMember()>
		Public Property Context As ContextCollection = New ContextCollection

	End Class

	<CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Item")>
	Public NotInheritable Class ContextCollection
		Inherits Dictionary(Of String, Object)
	End Class

End Namespace
