' Caches each report's canvas reference collection in one shared instance, keyed by a prefix plus
' the report ID, with a lifetime of one hour passed to the base cache. GetReferencesFromCanvas
' supplies the report's own database query as the loader for its key. The clear methods hold the
' cache lock while walking the keys under the prefix. They drop either every entry, or only the
' entries whose collection mentions a given document type, entity type or folder.
Imports Sydatra.Core.Internals
Imports LorroZa.Services.Canvas

Namespace Reports
Public NotInheritable Class ReportReferenceCache
	Inherits CacheManager
	''' <summary>
	''' Cache key for <see cref="CanvasReferenceCollection"/> object.
	''' {0} = Prefix constant.
	''' {1} = Report ID.
	''' </summary>
	Private Const PREFIX_FROM_CANVAS As String = "FromCanvas"
	
	Private Sub New()
		' TimeSpan(1,0,0) is 1 hour, 0 minutes and 0 seconds, and it is the cache lifetime handed
		' to the base class.
		MyBase.New(New TimeSpan(1,0,0))
	End Sub
	
	''' <summary>
	''' The constructor is private, so this property holds the only instance.
	''' </summary>
	Public Shared ReadOnly Property Instance As New ReportReferenceCache
	
	Public Sub Clear()
		Me.ClearReferencesFromCanvas()
	End Sub
	Public Sub ClearReferencesFromCanvas()
		SyncLock Me.CacheLock
		' The key built from the prefix alone, with no report ID, is the one used to look up the
		' keys to walk.
		For Each key As String In Me.GetKeys(Me.GetKey(PREFIX_FROM_CANVAS))
			Me.RemoveObject(key)
		Next
		End SyncLock
	End Sub
	Public Sub ClearReferencesFromDocType(ByVal docTypeID As Integer)
		SyncLock Me.CacheLock
		For Each key As String In Me.GetKeys(Me.GetKey(PREFIX_FROM_CANVAS))
			Dim refs As CanvasReferenceCollection = Me.GetObject(Of CanvasReferenceCollection)(key)
			' A reference with no DocumentTypeID never matches, so such entries stay cached.
			If refs.Any(Function(ref) ref.DocumentTypeID.HasValue AndAlso ref.DocumentTypeID.Value = docTypeID) Then
				Me.RemoveObject(key)
			End If
		Next
		End SyncLock
	End Sub
	Public Sub ClearReferencesFromEntType(ByVal entTypeID As Integer)
		SyncLock Me.CacheLock
		For Each key As String In Me.GetKeys(Me.GetKey(PREFIX_FROM_CANVAS))
			Dim refs As CanvasReferenceCollection = Me.GetObject(Of CanvasReferenceCollection)(key)
			If refs.Any(Function(ref) ref.EntityTypeID.HasValue AndAlso ref.EntityTypeID.Value = entTypeID) Then
				Me.RemoveObject(key)
			End If
		Next
		End SyncLock
	End Sub
	Public Sub ClearReferencesFromFolder(ByVal folderID As Integer)
		SyncLock Me.CacheLock
		For Each key As String In Me.GetKeys(Me.GetKey(PREFIX_FROM_CANVAS))
			Dim refs As CanvasReferenceCollection = Me.GetObject(Of CanvasReferenceCollection)(key)
			If refs.Any(Function(ref) ref.FolderID.HasValue AndAlso ref.FolderID.Value = folderID) Then
				Me.RemoveObject(key)
			End If
		Next
		End SyncLock
	End Sub
	Public Function GetReferencesFromCanvas(ByVal report As ReportTemplate) As CanvasReferenceCollection
		Dim key As String = Me.GetKey(PREFIX_FROM_CANVAS, report.Id)
		' The lambda that runs the report's own canvas query is handed over as the loader for this
		' report's key.
		Return Me.GetObject(Of CanvasReferenceCollection)(key, Function() report.GetReferencesFromCanvas())
	End Function
	''' <summary>
	''' Passes ReportTemplate as the type argument to the base key builder, together with the given
	''' parts.
	''' </summary>
	Private Function GetKey(ByVal ParamArray args() As Object) As String
		Return MyBase.GetKey(Of ReportTemplate)(args)
	End Function
End Class
End Namespace
