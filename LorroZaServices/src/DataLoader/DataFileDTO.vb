Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace DataLoader

	''' <summary>
	''' Represents a file which exists in its 'raw' format on the server, before it has been imported to our database. 
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class DataFileDTO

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

		''' <summary>
		''' The reported MIME type for this file.
		''' </summary>
		<DataMember>
		Public Property MimeType As String

	End Class

End Namespace
