Imports System.Runtime.Serialization

Namespace ListData

	''' <summary>
	''' Represents a request to delete one or more rows from a list.
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class DeleteRequest

		''' <summary>
		''' Identifier of the entity which rows are being deleted from.
		''' </summary>
		<DataMember()>
		Public Property EntityId As Integer?

		''' <summary>
		''' Identifier of the folder which rows are being deleted from.
		''' </summary>
		<DataMember()>
		Public Property FolderId As Integer?

		''' <summary>
		''' Identifiers of the rows to delete. It has no initializer, so it stays Nothing unless the
		''' sender sets it.
		''' </summary>
		<DataMember()>
		Public Property RowIds As List(Of Integer)

	End Class

End Namespace
