Imports System.Runtime.Serialization
Imports Sydatra.Services


Namespace Canvas.Forms

	''' <summary>
	''' Represents a dictionary which is passed to or from the client. 
	''' </summary>
	''' <remarks>This can be added to as necessary, to pass values specific to a context object.</remarks>
	<CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", KeyName:="ID", ValueName:="Value", ItemName:="Item")>
	Public NotInheritable Class ScriptContextDTO
		Inherits Dictionary(Of String, Object)

	End Class

End Namespace
