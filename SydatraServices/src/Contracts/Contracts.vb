Imports System.Runtime.Serialization

Namespace Contracts

	''' <summary>Contains data providing information about a file to import</summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public Class ImportRequest

		''' <summary>
		''' The wire names are the property names, so renaming a property changes the contract for
		''' every client.
		''' </summary>
		<DataMember> _
		Public Property FilePath As String

		<DataMember> _
		Public Property FileName As String

	End Class

	''' <summary>Contains data providing information about an exported file</summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public Class ExportResponse

		<DataMember> _
		Public Property FilePath As String

		<DataMember> _
		Public Property FileName As String

		<DataMember> _
		Public Property MimeType As String

	End Class

End Namespace
