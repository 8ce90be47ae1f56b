Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

	''' <summary>
	''' Has the same Name and Content members as ScriptPackDTO, without the MimeType that
	''' DataFileDTO carries.
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class ResourcePackDTO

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
