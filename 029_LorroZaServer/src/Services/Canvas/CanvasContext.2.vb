Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Services.Canvas


	''' <summary>
	''' Represents a context with the canvas.
	''' </summary>
	Friend NotInheritable Class CanvasContext
		Implements ICanvasContext

		''' <summary>
		''' Matches a name of one or more characters with no braces inside double braces. "Hi
		''' {{First}}" captures "First"; "{{}}" and "{{a{b}}" capture nothing.
		''' </summary>
		Private Shared ReadOnly Property VariableRegex As New Regex("\{\{([^\{\}]+)\}\}")

#Region " Properties "

		''' <summary>
		''' Gets the current user.
		''' </summary>
		Private CachedUser As User

		''' <summary>
		''' Gets the ID of the extension document.
		''' </summary>
		Friend ReadOnly Property DocumentID As Guid?

		''' <summary>
		''' Gets the ID of the entity.
		''' </summary>
		Friend ReadOnly Property EntityID As Integer?

		''' <summary>
		''' Gets the ID of the row.
		''' </summary>
		Friend ReadOnly Property RowID As Integer

		''' <summary>
		''' Gets the cached permissions.
		''' </summary>
		Private CachedPermissions As Integer?

		''' <summary>
		''' Gets whether this is being created.
		''' </summary>
		Friend ReadOnly Property IsCreate As Boolean

		''' <summary>
		''' Gets the type of entity.
		''' </summary>
		Friend ReadOnly Property EntType As EntityType

		''' <summary>
		''' Gets the parent entity.
		''' </summary>
		Friend ReadOnly Property Parent As EntityBase

		''' <summary>
		''' Gets the map of variables.
		''' </summary>
		Private ReadOnly Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

#Region " Singletons "

		''' <summary>
		''' Gets the entity cache.
		''' </summary>
		Private ReadOnly EntCache As EntityCache

		''' <summary>
		''' Gets the data tag session.
		''' </summary>
		Private ReadOnly Session As Lazy(Of DataTagSession)

		''' <summary>
		''' Gets the data access layer.
		''' </summary>
		Private ReadOnly DAL As ExtensionDAL

#End Region

#End Region

#Region " Constructors "

		''' <summary>
		''' Creates a new context for the given document and entity.
		''' </summary>
		''' <param name="documentID">The ID of the extension document.</param>
		Friend Sub New(ByVal documentID As Guid, ByVal entityID As Integer?, Optional ByVal rowID As Integer = 0)
			Me.DocumentID = documentID
			Me.EntityID = entityID
			Me.RowID = rowID

			' Without an entity ID the DAL stays Nothing. GetDAO and GetObject then return
			' Nothing, and SetObject does nothing.
			If entityID.HasValue Then
				Me.DAL = ExtensionSession.GetCurrent.GetDAL(entityID.Value, rowID)
			End If

			'Initialize singletons.
			Me.EntCache = New EntityCache
			' Lazy, so the session is built on first tag replacement. The lambda reads Parent at
			' that moment, so a parent assigned after this constructor returns is still used.
			Me.Session = New Lazy(Of DataTagSession)(Function() New DataTagSession(Nothing, Me.EntCache, Nothing, Me.Parent))

		End Sub

		''' <summary>
		''' Creates a new context for the given document and entity.
		''' </summary>
		''' <param name="documentID">The ID of the extension document.</param>
		Friend Sub New(ByVal documentID As Guid, ByVal ent As EntityBase, Optional ByVal rowID As Integer = 0, Optional ByVal isCreate As Boolean = False)
			' The cache is seeded with the given entity, so GetEntity for this ID is served from
			' the cache.
			Me.New(documentID, ent.Id, rowID)
			Me.EntCache.Add(ent)
			Me._IsCreate = isCreate
		End Sub

		''' <summary>
		''' Creates a new context for the given document and entity type.
		''' </summary>
		''' <param name="documentID">The ID of the extension document.</param>
		Friend Sub New(ByVal documentID As Guid, ByVal entType As EntityType, ByVal parent As EntityBase)
			' Chains with no entity ID, then swaps the Nothing DAL for one keyed by 0 and 0.
			Me.New(documentID, CType(Nothing, Integer?), 0)
			Me._EntType = entType
			Me._Parent = parent
			Me.DAL = ExtensionSession.GetCurrent.GetDAL(0, 0)
		End Sub

		''' <summary>
		''' Creates a copy of the given context using the given entity ID.
		''' </summary>
		''' <param name="that">The context to copy.</param>
		''' <param name="entityID">The ID of the entity.</param>
		Private Sub New(ByVal that As CanvasContext, ByVal entityID As Integer?, Optional ByVal rowID As Integer = 0)
			' The copy shares the user, entity cache and tag session with the source. Variables,
			' cached permissions, IsCreate, EntType and Parent start fresh.
			Me.DocumentID = that.DocumentID
			Me.EntityID = entityID
			Me.RowID = rowID

			If entityID.HasValue Then
				Me.DAL = ExtensionSession.GetCurrent.GetDAL(entityID.Value, rowID)
			End If

			Me.CachedUser = that.CachedUser
			Me.EntCache = that.EntCache
			' The shared Lazy means the tag session is built at most once across all copies, still
			' using the source's Parent.
			Me.Session = that.Session
		End Sub

#End Region

#Region " Methods "

		''' <summary>
		''' Creates a copy of the context with the given entity ID.
		''' </summary>
		''' <param name="entityID">The ID of he entity.</param>
		Friend Function Create(Optional ByVal entityID As Integer? = Nothing, Optional ByVal rowID As Integer = 0) As ICanvasContext Implements ICanvasContext.Create
			Return New CanvasContext(Me, entityID, rowID)
		End Function

		''' <summary>
		''' Flushes pending changes to the database.
		''' </summary>
		Friend Sub Flush() Implements ICanvasContext.Flush
			' Flushes the whole current extension session, not only this context's DAL.
			ExtensionSession.GetCurrent.Flush()
		End Sub


		''' <summary>
		''' Gets the current entity, if any.
		''' </summary>
		''' <returns>
		''' The current entity.
		''' </returns>
		Friend Function GetEntity() As EntityBase Implements ICanvasContext.GetEntity
			If Me.EntityID Is Nothing Then Return Nothing
			Return Me.EntCache.GetEntity(Me.EntityID.Value)
		End Function

		''' <summary>
		''' Gets an entity by ID.
		''' </summary>
		''' <param name="entID">The ID of the entity to get.</param>
		Friend Function GetEntity(ByVal entID As Integer, Optional ByVal depth As Integer = 0) As EntityBase Implements ICanvasContext.GetEntity
			Return Me.EntCache.GetEntity(entID, depth)
		End Function

		''' <summary>
		''' Gets the data access object (DAO) for the given extension.
		''' </summary>
		''' <param name="ext">The extension.</param>
		Friend Function GetDAO(ByVal ext As Extension) As ExtensionDAO Implements ICanvasContext.GetDAO
			Return Me.DAL?.GetDAO(ext)
		End Function

		''' <summary>
		''' Gets an object from the given column.
		''' </summary>
		''' <param name="col">The column to get from.</param>
		''' <returns>
		''' The object value of the column.
		''' </returns>
		Friend Function GetObject(ByVal col As ExtensionColumn) As Object Implements ICanvasContext.GetObject
			Return Me.DAL?.GetObject(col, False)
		End Function

		''' <summary>
		''' Sets an object to the given column.
		''' </summary>
		''' <param name="col">The column to set to.</param>
		''' <param name="obj">The object value to set.</param>
		Friend Sub SetObject(ByVal col As ExtensionColumn, ByVal obj As Object) Implements ICanvasContext.SetObject
			Me.DAL?.SetObject(col, obj)
		End Sub

		''' <summary>
		''' Gets the current user.
		''' </summary>
		Friend Function GetCurrentUser() As User Implements ICanvasContext.GetCurrentUser
			' Cached after the first lookup. If no user is found, Nothing is not cached, so every
			' call looks again.
			If Me.CachedUser Is Nothing Then Me.CachedUser = User.GetCurrentUser
			Return Me.CachedUser
		End Function

		''' <summary>
		''' Gets the current user ID.
		''' </summary>
		''' <returns>
		''' The ID of the current user.
		''' </returns>
		''' <remarks>
		''' This is safer to access than GetCurrentUser from the client side.
		''' </remarks>
		Friend Function GetCurrentUserID() As Integer? Implements ICanvasContext.GetCurrentUserID
			' Nothing when there is no current user.
			Return Me.GetCurrentUser?.Id
		End Function

		''' <summary>
		''' Checks that the user has the given permissions for the entity.
		''' </summary>
		''' <param name="perms">The necessary permissions.</param>
		''' <returns>
		''' True if has the permissions, false otherwise.
		''' </returns>
		Friend Function HasPermissions(ByVal perms As Integer) As Boolean Implements ICanvasContext.HasPermissions

			'Always allow if the entity is being created or there is no entity.
			If Me.IsCreate OrElse Me.EntityID Is Nothing Then Return True
			' Permissions are fetched once per context and reused for every later check. The early
			' False returns leave the cache empty, so those cases are retried.
			If Me.CachedPermissions Is Nothing Then
				Dim ent As EntityBase = Me.GetEntity
				If ent Is Nothing Then Return False
				' A file entity is checked against its parent's ACL. A file with no parent is
				' denied.
				If String.Equals(ent.Type.CustomId, "sys.file") Then
					ent = ent.GetParent
					If ent Is Nothing Then Return False
				End If

				'Store granted permissions.
				Dim currentUser As User = User.GetCurrentUser
				Me.CachedPermissions = ent.ACL.GetPermissions(currentUser)
			End If

			' Every requested bit must be granted. With granted 5 (0101), perms 4 gives True and
			' perms 6 gives False. Perms 0 is always True.
			Return (Me.CachedPermissions.Value And perms) = perms
		End Function

		''' <summary>
		''' Replaces data tags in the given string.
		''' </summary>
		''' <param name="text">The text to replace within.</param>
		''' <param name="result">The resulting HTML.</param>
		''' <returns>
		''' True if the result has no errors.
		''' </returns>
		Friend Function ReplaceTags(ByVal text As String, ByRef result As String) As Boolean
			Dim errors As New List(Of String)
			' This overload does not replace variables first.
			result = Me.Session.Value.ReplaceTags(text, Me.EntityID, Me.RowID, errors)
			Return errors.Count = 0
		End Function

		''' <summary>
		''' Replaces data tags in the given string and adds the errors to the given element.
		''' </summary>
		''' <param name="text">The text to replace within.</param>
		''' <param name="e">The element to add to.</param>
		''' <param name="prefix">The prefix for the errors.</param>
		''' <returns>
		''' The resulting text.
		''' </returns>
		Friend Function ReplaceTags(ByVal text As String, ByVal e As Element, ByVal prefix As String) As String Implements ICanvasContext.ReplaceTags
			' Null, empty or whitespace text comes back unchanged and adds no errors.
			If String.IsNullOrWhiteSpace(text) Then Return text

			'First replace variables.
			text = Me.ReplaceVariables(text)

			'Replace data tags and check for errors.
			Dim errors As New List(Of String)
			' Variables are already substituted here, so data tags written inside a variable value
			' are replaced as well.
			Dim result As String = Me.Session.Value.ReplaceTags(text, Me.EntityID, Me.RowID, errors)
			If errors.Count > 0 Then
				' One heading line is added, followed by each error as its own entry.
				e.AddError("{0} contains Data Tag errors:", prefix)
				For Each [error] As String In errors
					e.AddError([error])
				Next
			End If
			Return result
		End Function

		''' <summary>
		''' Sets a variable within the context.
		''' </summary>
		''' <param name="name">The name of the variable.</param>
		''' <param name="value">The value of the variable.</param>
		Friend Sub SetVariable(ByVal name As String, ByVal value As Object) Implements ICanvasContext.SetVariable
			' Names ignore case, and setting a name again overwrites it. A Nothing value makes its
			' placeholder disappear.
			Me.Variables(name) = value
		End Sub

		''' <summary>
		''' Replaces variables in the given text.
		''' </summary>
		''' <param name="text">The text to replace within.</param>
		Private Function ReplaceVariables(ByVal text As String) As String
			Dim matches As MatchCollection = VariableRegex.Matches(text)
			If matches.Count <= 0 Then Return text

			'Back to front to prevent index changes.
			Dim sb As New StringBuilder(text)
			' Later matches are replaced first, so earlier match indexes stay valid. For
			' "a{{x}}b{{y}}", y at index 7 is replaced before x at index 1.
			For i As Integer = matches.Count - 1 To 0 Step -1
				Dim match As Match = matches(i)
				Dim name As String = match.Groups(1).Value

				'Find variable by name.
				Dim value As Object = Nothing
				If Not Me.Variables.TryGetValue(name, value) Then
					' The doubled braces are literal, so {{Foo}} becomes "{Variable 'Foo' not
					' found.}". That text is not rescanned for variables.
					value = $"{{Variable '{name}' not found.}}"
				End If

				'Remove the match and insert the value, if any.
				sb.Remove(match.Index, match.Length)
				' Insert(Object) writes the value's ToString. A Nothing value leaves the
				' placeholder removed with nothing in its place.
				If value IsNot Nothing Then sb.Insert(match.Index, value)
			Next
			Return sb.ToString
		End Function

#End Region

	End Class


End Namespace
