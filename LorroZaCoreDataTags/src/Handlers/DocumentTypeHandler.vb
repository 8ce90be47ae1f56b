Imports LorroZa.Core.Files

Namespace Handlers
	''' <summary>the data tags handler for document types</summary>
	Friend NotInheritable Class DocumentTypeHandler
		Inherits DataTagHandler(Of DocumentTypeHandler)

#Region " Handler Properties "

		''' <summary>the list of handled tag keys</summary>
		Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
			Get
				Return {"doc", "doc.type"}
			End Get
		End Property

#End Region

#Region " Methods "

		''' <summary>gets the requested data</summary>
		''' <remarks>fetch methods are expected to either return a value or throw an exception</remarks>
		Public Overrides Function GetData(path As DataTagPath) As Object
			Dim docType = GetDocType(path)
			If docType Is Nothing Then Return Nothing
			' With no further key, the tag resolves to the type name.
			If Not path.HasNext() Then Return docType.Name
			path = path.GetNext()
			Select Case path.Key
				Case "id" : Return docType.Id
				Case "customid", "cid" : Return docType.CustomId
				Case "name" : Return docType.Name
				Case "description", "desc" : Return docType.Description
				Case "category", "cat" : Return docType.Category
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

		Private Shared Function GetDocType(path As DataTagPath) As DocumentType
			If path.Entity IsNot Nothing Then
				' When an entity is bound to the path it takes priority over any ID. If that
				' entity is not a File this yields Nothing, and GetData passes Nothing back
				' instead of throwing.
				Return TryCast(path.Entity, File)?.DocType
			End If

			If String.IsNullOrWhiteSpace(path.Value) Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Document Type ID must be specified!")
			End If

			'load the document type using either the ID or Custom ID
			Dim docType As DocumentType = Nothing
			Dim typeID As Int32 = 0
			' A numeric value is read as the ID and anything else as the custom ID, so a custom ID
			' made only of digits is looked up as an ID.
			If Int32.TryParse(path.Value, typeID) Then
				docType = DocumentType.Load(typeID)
			Else
				docType = DocumentType.Load(path.Value)
			End If

			If docType Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Document Type '{0}' not found!", path.Value)
			End If
			Return docType
		End Function

#End Region

	End Class
End Namespace
