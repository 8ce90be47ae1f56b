Imports LorroZa.Core.Extensions

Namespace Canvas

	''' <summary>
	''' Defines the interface to a canvas object model context object. This class
	''' is implemented by special index and child entity rows to expose contextual
	''' data associated with a canvas generating business object tree.
	''' </summary>
	Public Interface ICanvasContext

		''' <summary>
		''' Gets the ID of the document that contains this configuration
		''' or Nothing if the document ID is not set.
		''' </summary>
		ReadOnly Property DocumentID() As Guid?

		''' <summary>
		''' Gets the ID of the entity that contains this configuration
		''' or Nothing if the ID is not set.
		''' </summary>
		ReadOnly Property EntityID() As Integer?

		''' <summary>
		''' Gets the ID of the row that contains this configuration
		''' or zero if this context is not a child entity.
		''' </summary>
		ReadOnly Property RowID() As Integer

		''' <summary>
		''' Gets the entity type to use for the canvas.
		''' </summary>
		ReadOnly Property EntType() As EntityType

		''' <summary>
		''' If RowID is not zero, this is the Row's entity which contains
		''' the row.
		''' </summary>
		ReadOnly Property Parent() As EntityBase

		''' <summary>
		''' Creates a canvas context with the specified ID replacing the
		''' document ID.
		''' </summary>
		Function Create(Optional ByVal entID As Int32? = Nothing, Optional ByVal rowID As Int32 = 0) As ICanvasContext

		''' <summary>
		''' Commits cached objects in this context to the database.
		''' </summary>
		Sub Flush()

		''' <summary>
		''' Returns the entity this context represents.
		''' </summary>
		Function GetEntity() As EntityBase

		''' <summary>
		''' Gets the entity business object for the specified ID.
		''' </summary>
		''' <param name="entID">The ID of the entity to obtain.</param>
		''' <param name="depth">The depth to load relationships.</param>
		Function GetEntity(ByVal entID As Int32, Optional ByVal depth As Integer = 0) As EntityBase

		''' <summary>
		''' Gets a data object associated with the specified extension.
		''' </summary>
		Function GetDAO(ByVal ext As Extension) As ExtensionDAO

		''' <summary>
		''' Gets the object stored for the specified extension column.
		''' </summary>
		Function GetObject(ByVal col As ExtensionColumn) As Object

		''' <summary>
		''' Sets the object stored for the specified extension column.
		''' </summary>
		Sub SetObject(ByVal col As ExtensionColumn, ByVal obj As Object)

		''' <summary>
		''' Returns the current user.
		''' </summary>
		Function GetCurrentUser() As Security.User

		''' <summary>
		''' Returns the ID of the current user or Nothing for unauthenticated threads.
		''' </summary>
		Function GetCurrentUserID() As Integer?

		''' <summary>
		''' Determines whether the given permissions are granted in this context. It takes an Int32
		''' value, the same type IACL uses for its permission masks.
		''' </summary>
		Function HasPermissions(permissions As Integer) As Boolean

		''' <summary>
		''' Replaces the tags in the specified text, returning the result through
		''' the result parameter.
		''' </summary>
		Function ReplaceTags(ByVal text As String, ByRef result As String) As Boolean

		''' <summary>
		''' Replaces the tags in the specified text for the specified element
		''' and prefix.
		''' </summary>
		Function ReplaceTags(ByVal text As String, ByVal e As Element, ByVal prefix As String) As String

		''' <summary>
		''' Sets the value of the named variable.
		''' </summary>
		Sub SetVariable(ByVal name As String, ByVal value As Object)
	End Interface

End Namespace
