Namespace Handlers
	''' <summary>the data tags handler for entity types</summary>
	Friend NotInheritable Class EntityTypeHandler
		Inherits DataTagHandler(Of EntityTypeHandler)

#Region " Handler Properties "

		''' <summary>the list of handled tag keys</summary>
		Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
			Get
				Return {"type", "ent.type"}
			End Get
		End Property

#End Region

#Region " Methods "

		''' <summary>gets the requested data</summary>
		''' <remarks>fetch methods are expected to either return a value or throw an exception</remarks>
		Public Overrides Function GetData(path As DataTagPath) As Object
			Dim entityType = GetEntityType(path)
			If Not path.HasNext() Then Return entityType.Name

			' GetNextKey advances the path and reads its key in one step.
			Select Case path.GetNextKey()
				Case "id" : Return entityType.Id
				Case "customid", "cid" : Return entityType.CustomId
				Case "name" : Return entityType.Name
				Case "description", "desc" : Return entityType.Description
				Case "icon" : Return entityType.Icon
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

		Private Shared Function GetEntityType(path As DataTagPath) As EntityType
			If path.Entity IsNot Nothing Then
				' GetData reads entityType.Name without a null check, so a bound entity must have
				' its Type set.
				Return path.Entity.Type
			End If

			If String.IsNullOrWhiteSpace(path.Value) Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Entity Type ID must be specified!")
			End If

			'load the entity type using either the ID or Custom ID
			Dim entityType As EntityType = Nothing
			Dim typeID As Int32 = 0
			' A numeric value is read as the ID and anything else as the custom ID, so a custom ID
			' made only of digits is looked up as an ID.
			If Int32.TryParse(path.Value, typeID) Then
				entityType = EntityType.Load(typeID)
			Else
				entityType = EntityType.Load(path.Value)
			End If

			If entityType Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Entity Type '{0}' not found!", path.Value)
			End If
			Return entityType
		End Function

#End Region

	End Class
End Namespace
