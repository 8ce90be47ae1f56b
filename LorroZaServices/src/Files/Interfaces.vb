' Defines the file data contracts: a file description with its document type, a serializable
' collection of those descriptions, and two requests that carry sets of file IDs, one of them with
' a target folder ID.
Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Files
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class FileInfoDTO
		#Region "Properties"
		
		<DataMember()>
		Public Property ID As Integer
		
		<DataMember()>
		Public Property Name As String
		
		<DataMember()>
		Public Property Extension As String
		
		<DataMember()>
		Public Property Size As Long
		
		''' <summary>
		''' Global resolves the type from the root namespace, so a nested namespace named LorroZa
		''' cannot shadow it.
		''' </summary>
		<DataMember()>
		Public Property DocumentType As Global.LorroZa.Services.DocumentTypes.DocumentTypeDTO
		
		#End Region
		
	End Class
	
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="File")>
	Public NotInheritable Class FileInfoCollection
		Inherits List(Of FileInfoDTO)
		
		''' <summary>
		''' The collection contract needs a parameterless constructor. Declaring the IEnumerable
		''' constructor below removes the implicit default, so this empty one keeps deserialization
		''' working.
		''' </summary>
		Public Sub New()
			
		End Sub
		
		Public Sub New(ByVal items As IEnumerable(Of FileInfoDTO))
			' Copies the given items into the new list; List raises an ArgumentNullException if
			' items is Nothing.
			MyBase.New(items)
		End Sub
		
	End Class
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class FileInfoRequest
		#Region "Properties"
		
		<DataMember()>
		Public Property FileIDs As IntegerCollection = New IntegerCollection
		
		#End Region
		
	End Class
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class MoveFilesRequest
		#Region "Properties"
		
		<DataMember()>
		Public Property FileIDs As IntegerCollection = New IntegerCollection
		
		<DataMember()>
		Public Property FolderID As Integer
		
		#End Region
		
	End Class
	
End Namespace
