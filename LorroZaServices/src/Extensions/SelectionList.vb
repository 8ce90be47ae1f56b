' Describes a selection list as a data contract, plus a list type that serializes a sequence of
' them for the selection list client.
Imports System.Runtime.Serialization

Namespace Extensions
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class SelectionListDTO
		#Region "Properties"
		
		<DataMember()>
		Public Property ID As Integer?
		
		<DataMember()>
		Public Property CustomID As String
		
		<DataMember()>
		Public Property Name As String
		
		<DataMember()>
		Public Property Description As String
		
		<DataMember()>
		Public Property DataType As ListDataType
		
		''' <summary>
		''' Nullable, so a list with no decimal setting is written as nil rather than as zero.
		''' </summary>
		<DataMember()>
		Public Property DecimalPlaces As Integer?
		
		#End Region
		
	End Class
	
	''' <summary>
	''' Each element is written under the name List.
	''' </summary>
	<System.Runtime.Serialization.CollectionDataContractAttribute([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="List")>
	Public NotInheritable Class SelectionListCollection
		Inherits System.Collections.Generic.List(Of SelectionListDTO)
		
	End Class
	
End Namespace
