Imports Sydatra.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Reports
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Rules.Models
Imports LorroZa.Server.Services.Canvas

Namespace Services.Canvas
	Partial Friend NotInheritable Class CanvasContext
		Implements ICanvasContext

		Friend ReadOnly Property DocumentID As Guid?
		Friend ReadOnly Property EntityID As Integer?
		Friend ReadOnly Property RowID As Integer
		Friend ReadOnly Property EntType As EntityType
		Friend ReadOnly Property Parent As EntityBase

		Friend ReadOnly Property IsCreate As Boolean
			Get
				Return _IsCreate
			End Get
		End Property

		'----- Constructor
		Friend Sub New()
		End Sub

		Friend Sub New(ByVal documentID As Guid, ByVal entityID As Integer?, Optional ByVal rowID As Integer = 0)
			Me._DocumentID = documentID
			Me._EntityID = entityID
			Me._RowID = rowID

			If entityID.HasValue Then Me.DAL = ExtensionSession.GetCurrent.GetDAL(entityID.Value, rowID)

			Me.EntCache = New LorroZa.Core.EntityCache()
			Me.Session = New DataTagSession(Me.EntCache, Nothing)
		End Sub

		Friend Sub New(ByVal documentID As Guid, ByVal ent As EntityBase, Optional ByVal rowID As Integer = 0, Optional ByVal isCreate As Boolean = False)
			Me.New(documentID, ent.Id, rowID)
			' EntCache exists only after the chained constructor runs, so the entity is added
			' here.
			Me.EntCache.Add(ent, 0)
			Me._IsCreate = isCreate
		End Sub

		Friend Sub New(ByVal documentID As Guid, ByVal entType As EntityType, ByVal parent As EntityBase)
			Me.New(documentID, Nothing, 0)

			Me._EntType = entType
			Me._Parent = parent

			' The chained constructor sets no DAL when the entity ID is Nothing, so the DAL for
			' entity 0, row 0 is set here.
			Me.DAL = ExtensionSession.GetCurrent.GetDAL(0, 0)
		End Sub

		Private Sub New(ByVal that As CanvasContext, ByVal entityID As Integer?, Optional ByVal rowID As Integer = 0)
			Me._DocumentID = that.DocumentID
			Me._EntityID = entityID
			Me._RowID = rowID

			If entityID.HasValue Then Me.DAL = ExtensionSession.GetCurrent.GetDAL(entityID.Value, rowID)

			' Child contexts share the parent's entity cache and tag session but get their own DAL
			' for their entity and row.
			Me.EntCache = that.EntCache
			Me.Session = that.Session
		End Sub

		Friend Function Create(Optional ByVal entityID As Integer? = Nothing, Optional ByVal rowID As Integer = 0) As ICanvasContext Implements ICanvasContext.Create
			Return New CanvasContext(Me, entityID, rowID)
		End Function

		Friend Sub Flush() Implements ICanvasContext.Flush
			ExtensionSession.GetCurrent.Flush(Me.EntityID)
		End Sub

		Friend Function GetEntity() As EntityBase Implements ICanvasContext.GetEntity
			If Me.EntityID Is Nothing Then Return Nothing
			Return Me.EntCache.GetEntity(Me.EntityID.Value, 0)
		End Function

		Friend Function GetEntity(ByVal entID As Integer, Optional ByVal depth As Integer = 0) As EntityBase Implements ICanvasContext.GetEntity
			Return Me.EntCache.GetEntity(entID, depth)
		End Function

		Friend Function GetDAO(ByVal ext As Extension) As ExtensionDAO Implements ICanvasContext.GetDAO
			' With no DAL, reads return Nothing and SetObject does nothing.
			Return If(Me.DAL Is Nothing, Nothing, Me.DAL.GetDAO(ext))
		End Function

		Friend Function GetObject(ByVal col As ExtensionColumn) As Object Implements ICanvasContext.GetObject
			Return If(Me.DAL Is Nothing, Nothing, Me.DAL.GetObject(col, False))
		End Function

		Friend Sub SetObject(ByVal col As ExtensionColumn, ByVal obj As Object) Implements ICanvasContext.SetObject
			If Me.DAL IsNot Nothing Then Me.DAL.SetObject(col, obj)
		End Sub

		'----- Permissions
		Friend Function HasPermissions(ByVal perms As Integer) As Boolean Implements ICanvasContext.HasPermissions
			' A context being created, or one with no entity, passes every permission check. Only
			' the first successful lookup is cached, so a missing entity returns False and is
			' looked up again next call.
			If Me.IsCreate OrElse Me.EntityID Is Nothing Then Return True
			If Me.Permissions Is Nothing Then
				Dim ent = Me.GetEntity
				If ent Is Nothing Then Return False
				Me.Permissions = ent.ACL.GetPermissions(Nothing)
			End If
			' Every requested bit must be granted: with perms = 6, granted 4 gives False and
			' granted 6 gives True.
			Return (Me.Permissions.Value And perms) = perms
		End Function

		'----- Replace Tags
		Friend Function ReplaceTags(ByVal text As String, ByRef result As String) As Boolean
			Dim idxErr As Integer = 0
			result = Me.Session.ReplaceTags(text, Me.EntityID, Me.RowID, idxErr)
			' Success only when the session leaves the error index at 0.
			Return (idxErr = 0)
		End Function

		Friend Function ReplaceTags(ByVal text As String, ByVal e As Element, ByVal prefix As String) As String Implements ICanvasContext.ReplaceTags
			Dim val As String = Nothing
			' The replaced text is still returned when errors are reported.
			If Me.ReplaceTags(text, val) = False Then e.AddError($"{prefix}: contains Data Tag errors.")
			Return val
		End Function
	End Class
End Namespace
