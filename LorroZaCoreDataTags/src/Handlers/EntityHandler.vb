Namespace Handlers
	''' <summary>the data tags handler for entities</summary>
	Friend NotInheritable Class EntityHandler
		Inherits DataTagHandler(Of EntityHandler)

#Region " Handler Properties "

		''' <summary>the list of handled tag keys</summary>
		Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
			Get
				Return {"ent", "~", "$"}
			End Get
		End Property

#End Region

#Region " Methods "

		''' <summary>registers the nested types</summary>
		Public Sub New()
			Call Register(EntityTypeHandler.Instance)
			Call Register(ExpressionHandler.Instance)
			Call Register(ExtensionHandler.Instance)
			Call Register(FileHandler.Instance)
			Call Register(ProcessHandler.Instance)
			Call Register(TagHandler.Instance)
		End Sub

		''' <summary>gets the requested data</summary>
		''' <remarks>fetch methods are expected to either return a value or throw an exception</remarks>
		Public Overrides Function GetData(path As DataTagPath) As Object
			Dim entity = GetEntity(path)
			If entity Is Nothing Then Return Nothing
			If Not path.HasNext() Then Return entity.Name

			path.Entity = entity
			' "$" passes the whole path, now bound to this entity, to the extension handler before
			' the key is advanced.
			If path.Key = "$" Then Return ExtensionHandler.Instance.GetData(path)

			path = path.GetNext()
			Select Case path.Key
				Case "id" : Return entity.Id
				Case "name" : Return entity.Name
				Case "description", "desc" : Return entity.Description
				' Falls back to the entity type's icon when the entity has none.
				Case "icon" : Return If(entity.Icon, entity.Type.Icon)
				' The separator comes from the "sep" URL parameter and defaults to a comma.
				Case "tags" : Return entity.Tags.Join(path.URL.Parameter("sep", ","))
				Case "created.date", "crdate", "crd" : Return FormatDate(path, entity.CreatedDate)
				Case "created.user", "cruser", "cru" : Return GetUserData(path, entity.CreatedBy)
				Case "changed.date", "chdate", "chd" : Return FormatDate(path, entity.ChangedDate)
				Case "changed.user", "chuser", "chu" : Return GetUserData(path, entity.ChangedBy)
				Case Else
					Return MyBase.GetData(path)
			End Select
		End Function

		Private Function GetEntity(path As DataTagPath) As EntityBase
			If path.Entity IsNot Nothing Then Return path.Entity

			Dim entity As EntityBase = Nothing
			Dim depth = path.Depth

			'get entity by ID value
			If Not String.IsNullOrWhiteSpace(path.Value) Then
				'if not a number, then we have an invalid ID
				Dim entID As Int32 = 0
				' Entity IDs must be numeric. Unlike the type handlers, there is no fallback to a
				' custom ID.
				If Not Int32.TryParse(path.Value, entID) Then
					Throw New DataTagException(DataTagError.InvalidObjectID, path.URL, "Invalid Entity ID: '{0}'", path.Value)
				End If

				'fetch the requested entity with no regard to a specific depth
				entity = path.Session.GetCachedEntity(entID, 0)
				If entity Is Nothing Then
					Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Entity '{0}' not found!", entID)
				End If

				'fall through to the depth lookup
			Else
				'get entity by ID value
				If path.EntID.HasValue AndAlso path.EntID.Value <> 0 Then
					entity = path.Session.GetCachedEntity(path.EntID.Value, 0)
					' An ID taken from path.EntID that finds nothing returns Nothing, while an
					' explicit ID in the value throws ObjectNotFound.
					If entity Is Nothing Then Return Nothing

				ElseIf path.Session.Parent Is Nothing Then
					'not much we can do if a session is not specified, and no ID was given
					Return Nothing

				ElseIf depth <= 0 AndAlso path.CustomID Is Nothing Then
					'a session must be bound to this view, and no depth/cid are specified
					Return Nothing
				Else
					' Starting from the session parent uses up one level of the requested depth.
					If depth > 0 Then depth -= 1

					'must traverse the hierarchy to return a specific depth (or cid)
					entity = path.Session.Parent

				End If

			End If

			' An entity found by explicit ID also reaches here, so depth and custom ID are
			' resolved relative to it. Depth wins when both are given.
			If depth > 0 Then
				Return path.Session.GetCachedEntity(entity.Id, depth)
			ElseIf path.CustomID IsNot Nothing Then
				Return path.Session.GetCachedEntity(entity.Id, path.CustomID)
			End If
			Return entity
		End Function

#End Region

	End Class
End Namespace
