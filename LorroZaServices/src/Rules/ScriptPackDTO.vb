Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Rules

	''' <summary>
	''' Has the same Name and Content members as ResourcePackDTO, but is kept as a separate contract
	''' type.
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class ScriptPackDTO

		''' <summary>
		''' The filename which this file was read from.
		''' </summary>
		<DataMember>
		Public Property Name As String

		''' <summary>
		''' The binary content of the file.
		''' </summary>
		<DataMember, NotLogged>
		Public Property Content As Byte()

	End Class

End Namespace
