' Holds the state a canvas is rendered against: a document, an optional entity and row, a data
' access layer for that entity, an entity cache, a lazily built data tag session, a cached user
' and permission mask, and a table of named variables. The constructors choose the target. Create
' derives sub-contexts that share the cache, session and cached user but get their own entity,
' row, DAL and variable table. The element-aware ReplaceTags first substitutes {{name}} variables,
' then runs data tags through the session and reports any errors on the element. A successful
' permission lookup is computed once per context and then reused.
Imports System.Text.RegularExpressions
Imports Sydatra.Logging
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security

Namespace Services.Canvas
    Partial Friend NotInheritable Class CanvasContext
        Implements ICanvasContext

        Friend Sub New()
        End Sub

        Friend Sub New(documentID As Guid,
                       entityID As Integer?,
                       Optional rowID As Integer = 0)

            _DocumentID = documentID
            _EntityID = entityID
            _RowID = rowID

            If entityID IsNot Nothing Then
                DAL = ExtensionSession.GetCurrent.GetDAL(entityID, rowID)
            End If

            ' Each public constructor starts a new cache; only sub-contexts made by Create share
            ' one.
            EntCache = New EntityCache

            ' The lambda reads Parent only when Value is first used, so the entity-type
            ' constructor can set _Parent after chaining here and the session still receives it.
            Session = New Lazy(Of DataTagSession)(Function() New DataTagSession(DataHandler:=Nothing,
                                                                                EntCache,
                                                                                ExtCache:=Nothing,
                                                                                Parent))

        End Sub

        Friend Sub New(documentID As Guid,
                       ent As EntityBase,
                       Optional rowID As Integer = 0,
                       Optional isCreate As Boolean = False)

            ' The chained constructor builds the DAL and cache; the supplied entity is then added
            ' to that fresh cache.
            Me.New(documentID, ent.Id, rowID)

            Me.EntCache.Add(ent)
            _IsCreate = isCreate

        End Sub

        Friend Sub New(documentID As Guid,
                       entType As EntityType,
                       parent As EntityBase)

            ' The typed Nothing selects the Integer? overload; a bare Nothing would also fit the
            ' EntityBase overload.
            Me.New(documentID, CType(Nothing, Integer?), 0)

            _EntType = entType
            _Parent = parent

            ' The chained call skipped the DAL because entityID was Nothing, so one is created
            ' here for entity and row 0.
            DAL = ExtensionSession.GetCurrent.GetDAL(0, 0)

        End Sub

        'Used for SubCanvas
        Private Sub New(that As CanvasContext,
                        entityID As Integer?,
                        Optional rowID As Integer = 0)

            _DocumentID = that.DocumentID
            _EntityID = entityID
            _RowID = rowID

            If entityID IsNot Nothing Then
                DAL = ExtensionSession.GetCurrent.GetDAL(entityID, rowID)
            End If

            ' Copied once at creation: if the source has not yet loaded its user, this context
            ' loads its own. The type, parent, create flag, permission mask and variables are not
            ' carried over.
            Me.CachedUser = that.CachedUser
            Me.EntCache = that.EntCache
            Me.Session = that.Session

        End Sub

        Friend Function Create(Optional entityID As Integer? = Nothing,
                               Optional rowID As Integer = 0) As ICanvasContext Implements ICanvasContext.Create

            Return New CanvasContext(Me, entityID, rowID)

        End Function

        Friend Sub Flush() Implements ICanvasContext.Flush

            ' Flushes the current extension session as a whole, not just this context's DAL.
            ExtensionSession.GetCurrent.Flush()

        End Sub

        ''' <summary>
        ''' Captures the name inside double braces; the name needs at least one non-brace character,
        ''' so "{{}}" does not match.
        ''' </summary>
        Private Shared ReadOnly Property VariableRegex As New Regex("\{\{([^\{\}]+)\}\}")

        Private _DocumentID As Guid?
        Private _EntityID As Integer?
        Private _RowID As Integer
        Private _EntType As EntityType
        Private _Parent As EntityBase
        Private _IsCreate As Boolean
        Private Session As Lazy(Of DataTagSession)
        Private CachedUser As User
        Private CachedPermissions As Integer?

        Friend ReadOnly Property DocumentID As Guid? Implements ICanvasContext.DocumentID
            Get
                Return _DocumentID
            End Get
        End Property

        Friend ReadOnly Property EntityID As Integer? Implements ICanvasContext.EntityID
            Get
                Return _EntityID
            End Get
        End Property

        Friend ReadOnly Property RowID As Integer Implements ICanvasContext.RowID
            Get
                Return _RowID
            End Get
        End Property

        Friend ReadOnly Property EntType As EntityType Implements ICanvasContext.EntType
            Get
                Return _EntType
            End Get
        End Property

        Friend ReadOnly Property Parent As EntityBase Implements ICanvasContext.Parent
            Get
                Return Me._Parent
            End Get
        End Property

        Friend ReadOnly Property IsCreate As Boolean
            Get
                Return Me._IsCreate
            End Get
        End Property

        Friend ReadOnly Property EntCache As EntityCache

        Friend Function GetEntity() As EntityBase Implements ICanvasContext.GetEntity

            ' A context with no entity, such as one built for an entity type, yields Nothing.
            If EntityID Is Nothing Then Return Nothing

            Return EntCache.GetEntity(EntityID)

        End Function

        Friend Function GetEntity(entID As Integer,
                                  Optional depth As Integer = 0) As EntityBase Implements ICanvasContext.GetEntity

            Return EntCache.GetEntity(entID, depth)

        End Function

        Friend ReadOnly Property DAL As ExtensionDAL

        Friend Function GetDAO(ext As Extension) As ExtensionDAO Implements ICanvasContext.GetDAO

            ' With no DAL these members return Nothing, or do nothing in SetObject.
            Return DAL?.GetDAO(ext)

        End Function

        Friend Function GetObject(col As ExtensionColumn) As Object Implements ICanvasContext.GetObject

            Return DAL?.GetObject(col, False)

        End Function

        Friend Sub SetObject(col As ExtensionColumn,
                             obj As Object) Implements ICanvasContext.SetObject

            DAL?.SetObject(col, obj)

        End Sub

        Friend Function GetCurrentUser() As User Implements ICanvasContext.GetCurrentUser
            If CachedUser Is Nothing Then
                CachedUser = User.GetCurrentUser
            End If
            Return CachedUser
        End Function

        Friend Function GetCurrentUserID() As Integer? Implements ICanvasContext.GetCurrentUserID

            Return GetCurrentUser()?.Id

        End Function

        Friend Function HasPermissions(perms As Integer) As Boolean Implements ICanvasContext.HasPermissions

            ' New records and contexts without an entity are allowed every permission.
            If IsCreate Then Return True

            If EntityID Is Nothing Then Return True

            If CachedPermissions Is Nothing Then
                Dim ent = GetEntity()
                ' Returning here leaves CachedPermissions unset, so the lookup is retried on the
                ' next call.
                If ent Is Nothing Then Return False

                ' For file entities the parent's ACL decides.
                If String.Equals(ent.Type.CustomId, "sys.file") Then
                    ent = ent.GetParent
                    If ent Is Nothing Then Return False
                End If
                Dim currentUser = User.GetCurrentUser
                CachedPermissions = ent.ACL.GetPermissions(currentUser)
                ' A guest user keeps the read bit alone (from CanvasContext.3.vb).
                If currentUser.LicenseType = Global.LorroZa.Services.Security.UserLicenseType.GuestUser Then CachedPermissions = CachedPermissions And 1
            End If

            ' Every requested bit must be present: with a cached mask of 1, asking for 3 gives 1
            ' And 3 = 1, which is not 3, so False.
            Return (CachedPermissions.Value And perms) = perms

        End Function

        Friend Function ReplaceTags(text As String,
                                    ByRef result As String) As Boolean Implements ICanvasContext.ReplaceTags

            Dim errors As New List(Of String)
            ' This overload does not expand {{variables}}. The result is set even when errors
            ' occur; the return value only reports whether there were none.
            result = Session.Value.ReplaceTags(text, EntityID, RowID, errors)

            Return (errors.Count = 0)

        End Function

        Friend Function ReplaceTags(text As String,
                                    e As Element,
                                    prefix As String) As String Implements ICanvasContext.ReplaceTags

            ' Blank or Nothing text is returned unchanged, with no errors added.
            If String.IsNullOrWhiteSpace(text) Then Return text

            ' Variables are expanded before data tags, so a variable value that contains tag
            ' syntax is itself resolved by the session.
            text = ReplaceVariables(text)

            Dim errors As New List(Of String)
            Dim str = Session.Value.ReplaceTags(text, EntityID, RowID, errors)

            If errors.Count > 0 Then
                e.AddError("{0} contains Data Tag errors:", prefix)
                For Each err As String In errors
                    e.AddError(err)
                Next
            End If

            Return str

        End Function

        Friend Sub SetVariable(name As String, value As Object) Implements ICanvasContext.SetVariable

            Variables(name) = value

        End Sub

        Private Function ReplaceVariables(text As String) As String

            Dim matches = VariableRegex.Matches(text)
            If matches.Count = 0 Then Return text

            Dim sb As New System.Text.StringBuilder(text)
            ' Working from the last match backwards keeps earlier indices valid. For
            ' "a{{x}}b{{y}}", {{y}} at index 7 is replaced first, so {{x}} still starts at 1.
            For i = (matches.Count - 1) To 0 Step -1
                Dim match = matches(i)

                Dim name = match.Groups(1).Value
                Dim v As Object = Nothing
                If Not Variables.TryGetValue(name, v) Then
                    ' An unknown name is replaced by a visible message rather than left as a
                    ' placeholder.
                    v = $"{{Variable '{name}' not found.}}"
                End If

                sb.Remove(match.Index, match.Length)
                ' A variable set to Nothing just removes its placeholder; other values are
                ' inserted as text.
                If v IsNot Nothing Then
                    sb.Insert(match.Index, v)
                End If
            Next

            Return sb.ToString

        End Function

        ''' <summary>
        ''' Names are matched case-insensitively, so "Title" and "TITLE" refer to the same entry,
        ''' and SetVariable overwrites any earlier value.
        ''' </summary>
        Private Variables As New Dictionary(Of String, Object)(System.StringComparer.OrdinalIgnoreCase)

    End Class
End Namespace
