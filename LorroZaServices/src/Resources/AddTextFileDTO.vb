' Data contract holding a new text file's name, string content and optional folder Guid, passed to
' AddTextFile with a DuplicateFileMode.
Imports Sydatra.Services
Imports System.Runtime.Serialization

Namespace Resources
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class AddTextFileDTO

		<DataMember()> _
		Public Property Name() As String

		<DataMember()> _
		Public Property [Content]() As String

		<DataMember()> _
		Public Property FolderID() As Nullable(Of Guid)

	End Class


End Namespace
