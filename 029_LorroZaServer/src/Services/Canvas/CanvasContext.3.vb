Imports System.Text.RegularExpressions
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security

Namespace Services.Canvas


    Friend NotInheritable Class CanvasContext
        Implements ICanvasContext

        ''' <summary>
        ''' Matches "{{name}}" where the name has no braces. Group 1 is the name, e.g. "Hi
        ''' {{First}}" gives "First".
        ''' </summary>
        Private Shared ReadOnly Property VariableRegex As Regex = New Regex("\{\{([^\{\}]+)\}\}")

        Friend ReadOnly Property DocumentID As Guid?
        Friend ReadOnly Property EntityID As Integer?
        Friend ReadOnly Property RowID As Integer
        Friend ReadOnly Property EntType As EntityType
        Friend ReadOnly Property Parent As EntityBase

        Friend ReadOnly Property IsCreate As Boolean

        Friend Sub New(documentID As Guid, entityID As Integer?, Optional rowID As Integer = 0)
            Me.DocumentID = documentID
            Me.EntityID = entityID
            Me.RowID = rowID

            If entityID.HasValue Then
                Me.DAL = ExtensionSession.GetCurrent().GetDAL(entityID.Value, rowID)
            End If

            Me.EntCache = New EntityCache()

            ' The lambda reads Parent when the session is first used, not now, so the third
            ' constructor can still assign Parent after chaining here.
            Session = New Lazy(Of DataTagSession)(Function() New DataTagSession(Nothing, Me.EntCache, Nothing, Parent))
        End Sub

        Friend Sub New(documentID As Guid, ent As EntityBase, Optional rowID As Integer = 0, Optional isCreate As Boolean = False)
            Me.New(documentID, ent.Id, rowID)
            ' Seeds the cache so GetEntity returns this instance instead of loading it again.
            Me.EntCache.Add(ent)
            _IsCreate = isCreate
        End Sub

        Friend Sub New(documentID As Guid, entType As EntityType, parent As EntityBase)
            Me.New(documentID, Nothing, 0)
            Me.EntType = entType
            Me.Parent = parent

            ' The chained constructor had no entity ID and so created no DAL, which is why it is
            ' fetched here.
            Me.DAL = ExtensionSession.GetCurrent().GetDAL(0, 0)
        End Sub

        ''' <summary>
        ''' The child context shares the entity cache and tag session with its source, so loaded
        ''' entities are reused across both.
        ''' </summary>
        Private Sub New(that As CanvasContext, entityID As Integer?, Optional rowID As Integer = 0)
            Me.DocumentID = that.DocumentID
            Me.EntityID = entityID
            Me.RowID = rowID

            If entityID.HasValue Then
                Me.DAL = ExtensionSession.GetCurrent().GetDAL(entityID.Value, rowID)
            End If

            Me.EntCache = that.EntCache

            Session = that.Session
        End Sub

        Friend Function Create(Optional entityID As Integer? = Nothing, Optional rowID As Integer = 0) As ICanvasContext
            Return New CanvasContext(Me, entityID, rowID)
        End Function

        Private Function ICanvasContext_Create(entityID As Integer?, rowID As Integer) As ICanvasContext Implements ICanvasContext.Create
            Return Create(entityID, rowID)
        End Function

        Friend Sub Flush()
            ExtensionSession.GetCurrent.Flush(Me.EntityID)
        End Sub

        Private Sub ICanvasContext_Flush() Implements ICanvasContext.Flush
            Flush()
        End Sub

#Region "Variables"
        ''' <summary>
        ''' Variable names are looked up case-insensitively, so "{{first}}" finds "First".
        ''' </summary>
        Friend ReadOnly Property Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
#End Region

        Friend Function GetEntity() As EntityBase
            If EntityID Is Nothing Then Return Nothing

            Return EntCache.GetEntity(EntityID.Value)
        End Function

        Private Function ICanvasContext_GetEntity() As EntityBase Implements ICanvasContext.GetEntity
            Return GetEntity()
        End Function

        Friend Function GetEntity(entID As Integer, Optional depth As Integer = 0) As EntityBase
            Return EntCache.GetEntity(entID, depth)
        End Function

        Private Function ICanvasContext_GetEntity(entID As Integer, depth As Integer) As EntityBase Implements ICanvasContext.GetEntity
            Return GetEntity(entID, depth)
        End Function

#Region "DAL"
        Private ReadOnly Property DAL As BaseExtensionDAO

        Friend Property EntCache As EntityCache

        ''' <summary>
        ''' With no entity ID the DAL is Nothing, so this returns Nothing and SetObject does
        ''' nothing.
        ''' </summary>
        Friend Function GetDAO(ext As Extension) As ExtensionDAO
            Return DAL?.GetDAO(ext)
        End Function

        Private Function ICanvasContext_GetDAO(ext As Extension) As ExtensionDAO Implements ICanvasContext.GetDAO
            Return GetDAO(ext)
        End Function

        Friend Function GetObject(col As ExtensionColumn) As Object
            Return DAL?.GetObject(col, False)
        End Function

        Private Function ICanvasContext_GetObject(col As ExtensionColumn) As Object Implements ICanvasContext.GetObject
            Return GetObject(col)
        End Function

        Friend Sub SetObject(col As ExtensionColumn, obj As Object)
            DAL?.SetObject(col, obj)
        End Sub

        Private Sub ICanvasContext_SetObject(col As ExtensionColumn, obj As Object) Implements ICanvasContext.SetObject
            SetObject(col, obj)
        End Sub
#End Region

#Region "Security"
        Private Property CachedPermissions As Integer?

        Friend Function HasPermissions(perms As Integer) As Boolean
            ' While creating, or with no entity, every permission check passes.
            If IsCreate OrElse Not EntityID.HasValue() Then Return True

            ' Permissions are computed once per context and reused. Contexts made by Create start
            ' with no cached value.
            If Not CachedPermissions.HasValue Then
                Dim ent = GetEntity()

                ' A missing entity is not cached, so the lookup is retried on the next call.
                If ent Is Nothing Then Return False

                Dim currentUser = User.GetCurrentUser()

                CachedPermissions = ent.ACL.GetPermissions(currentUser)

                'hack for the moment to allow anon users to see everything, 
                If currentUser.LicenseType = Global.LorroZa.Services.Security.UserLicenseType.GuestUser Then CachedPermissions = CachedPermissions And 1
            End If

            ' Every requested bit must be present, e.g. perms 3 with cached 1 gives False.
            Return (CachedPermissions.Value And perms) = perms
        End Function

        Private Function ICanvasContext_HasPermissions(perms As Integer) As Boolean Implements ICanvasContext.HasPermissions
            Return HasPermissions(perms)
        End Function

#End Region

#Region "Data Tags"
        Private ReadOnly Property Session As Lazy(Of DataTagSession)

        ''' <summary>
        ''' Variables are not replaced here, and tag errors are discarded. The result is True only
        ''' when there were none.
        ''' </summary>
        Friend Function ReplaceTags(text As String, ByRef result As String) As Boolean
            Dim errors = New List(Of String)()

            result = Session.Value.ReplaceTags(text, EntityID, RowID, errors)

            Return errors.Count = 0
        End Function

        Friend Function ReplaceTags(text As String, e As Element, prefix As String) As String Implements ICanvasContext.ReplaceTags
            ' Null or blank text is returned as-is, and no errors are added.
            If String.IsNullOrWhiteSpace(text) Then Return text

            ' Variables are replaced before data tags, so a variable value containing data tag
            ' text is processed as tags too.
            text = ReplaceVariables(text)

            Dim errors = New List(Of String)()
            Dim result = Session.Value.ReplaceTags(text, EntityID, RowID, errors)

            If errors.Count > 0 Then
                e.AddError("{0} contains Data Tag errors:", prefix)

                For Each err In errors
                    e.AddError(err)
                Next
            End If

            Return result
        End Function
#End Region

#Region "REST Action"
        Friend Sub SetVariable(name As String, value As Object)
            Variables(name) = value
        End Sub

        Private Sub ICanvasContext_SetVariable(name As String, value As Object) Implements ICanvasContext.SetVariable
            SetVariable(name, value)
        End Sub

        Private Function ReplaceVariables(text As String) As String
            Dim matches = CanvasContext.VariableRegex.Matches(text)

            If matches.Count > 0 Then
                Dim sb = New System.Text.StringBuilder(text)

                'iterate backwards so that as longer string are replaced it doesn't affect the indexes on the match objects because
                '  the that already been processed is behind this one
                For i = matches.Count - 1 To 0 Step -1
                    Dim match = matches(i)
                    Dim varName = match.Groups(1).Value
                    Dim varValue As Object = Nothing

                    ' An unknown name is not left as-is. It becomes visible message text, so
                    ' "{{Foo}}" renders as "{Variable 'Foo' not found.}".
                    If Not Variables.TryGetValue(varName, varValue) Then varValue = String.Format("{{Variable '{0}' not found.}}", varName)

                    ' Removing and then inserting at the same index swaps the placeholder in
                    ' place. A variable set to Nothing removes the placeholder and leaves nothing
                    ' behind.
                    sb.Remove(match.Index, match.Length)

                    If varValue IsNot Nothing Then sb.Insert(match.Index, varValue)
                Next

                text = sb.ToString()
            End If

            Return text
        End Function
#End Region
    End Class
End Namespace
