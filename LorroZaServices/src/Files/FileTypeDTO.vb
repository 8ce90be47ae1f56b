' Services
Imports System.Runtime.Serialization

Namespace Files

	''' <summary>
	''' Wraps a supported file.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class FileTypeDTO

		''' <summary>
		''' The extension of the file.
		''' </summary>
		''' <returns>The extension of the file</returns>
		<DataMember()>
		Public Property Extension As String

		''' <summary>
		''' The name of the file.
		''' </summary>
		''' <returns>The name of the file</returns>
		<DataMember()>
		Public Property Name As String

		''' <summary>
		''' The embedded icon resource path for the file.
		''' </summary>
		''' <returns>The embedded icon resource path for the file</returns>
		<DataMember()>
		Public Property Icon As String

		''' <summary>
		''' The mime type of the file.
		''' </summary>
		''' <returns>The mime type of the file</returns>
		<DataMember()>
		Public Property MimeType As String

	End Class

End Namespace
