Imports System.Text
Imports Sydatra.Services.Collections
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Rules

Namespace Rules
''' <summary>
''' A singleton class for managing script reference information.
''' </summary>
Public NotInheritable Class ScriptReferenceCache : Inherits Sydatra.Core.Internals.CacheManager

    ''' <summary>
    ''' lookup key start for references from canvas
    ''' </summary>
    Private Const PREFIX_FROM_CANVAS As String = "FromCanvas"

    ''' <summary>
    ''' lookup key start
    ''' </summary>
    Private Const PREFIX_FROM_SCRIPTS As String = "FromScripts"

    ''' <summary>
    ''' lookup key start
    ''' </summary>
    Private Const PREFIX_TO_SCRIPTS As String = "ToScripts"

    ''' <summary>
    ''' lookup key start
    ''' </summary>
    Private Const PREFIX_REFERENCES As String = "References"

#Region " Constructors "

    ''' <summary>
    ''' single instance
    ''' </summary>
    Private Shared _Instance As New ScriptReferenceCache()

    ''' <summary>
    ''' Gets the single instance of the reference cache
    ''' </summary>
    Public Shared ReadOnly Property Instance() As ScriptReferenceCache
        Get
            Return _Instance
        End Get
    End Property

    ''' <summary>
    ''' constructor
    ''' </summary>
    Private Sub New()

        ' Entries are given a one-hour span (1 h, 0 min, 0 s). The clear methods below drop them
        ' sooner when scripts, document types, entity types or folders change.
        MyBase.New(New TimeSpan(1, 0, 0))

    End Sub

#End Region

    ''' <summary>
    ''' Clear the cache
    ''' </summary>
    Public Sub Clear()

        Dim fromCanvasKey As String = GetKey(PREFIX_FROM_CANVAS)
        Dim fromScriptsKey As String = GetKey(PREFIX_FROM_SCRIPTS)
        Dim toScriptsKey As String = GetKey(PREFIX_TO_SCRIPTS)
        Dim refsKey As String = GetKey(PREFIX_REFERENCES)

        SyncLock Me.CacheLock

            ' Removes every entry under any of the four prefixes, holding CacheLock so the other
            ' clear methods cannot interleave with this loop.
            For Each key As String In Me.GetKeys(fromCanvasKey, fromScriptsKey, toScriptsKey, refsKey)
                Me.RemoveObject(key)
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Clears the references.
    ''' </summary>
    Public Sub ClearReferences()

        SyncLock Me.CacheLock
            For Each key As String In Me.GetKeys(GetKey(PREFIX_REFERENCES))
                Me.RemoveObject(key)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears the references from canvas.
    ''' </summary>
    Public Sub ClearReferencesFromCanvas()
        SyncLock Me.CacheLock
            For Each key As String In Me.GetKeys(GetKey(PREFIX_FROM_CANVAS))
                Me.RemoveObject(key)
            Next
            ' Combined lookups from GetReferences are not inspected, so any change here drops all
            ' of them. Calling it inside this SyncLock is allowed because Monitor locks are
            ' reentrant on the same thread.
            ClearReferences()
        End SyncLock
    End Sub

    ''' <summary>
    ''' clears canvas references from the specified document type
    ''' </summary>
    Public Sub ClearReferencesFromDocType(ByVal docTypeID As Integer)

        SyncLock Me.CacheLock

            For Each key As String In Me.GetKeys(GetKey(PREFIX_FROM_CANVAS))
                Dim refs As CanvasReferenceCollection = Me.GetObject(Of CanvasReferenceCollection)(key)
                ' Only entries holding a reference from the given document type are dropped.
                ' References with no document type are kept.
                If refs.Any(Function(ref) ref.DocumentTypeID.HasValue AndAlso ref.DocumentTypeID.Value = docTypeID) Then
                    Me.RemoveObject(key)
                End If
            Next
            ClearReferences()

        End SyncLock

    End Sub

    ''' <summary>
    ''' clears canvas references from the specified entity type
    ''' </summary>
    Public Sub ClearReferencesFromEntType(ByVal entTypeID As Integer)

        SyncLock Me.CacheLock

            For Each key As String In Me.GetKeys(GetKey(PREFIX_FROM_CANVAS))
                Dim refs As CanvasReferenceCollection = Me.GetObject(Of CanvasReferenceCollection)(key)
                If refs.Any(Function(ref) ref.EntityTypeID.HasValue AndAlso ref.EntityTypeID.Value = entTypeID) Then
                    Me.RemoveObject(key)
                End If
            Next
            ClearReferences()

        End SyncLock

    End Sub

    ''' <summary>
    ''' clears canvas references from the specified folder
    ''' </summary>
    Public Sub ClearReferencesFromFolder(ByVal folderID As Integer)

        SyncLock Me.CacheLock

            For Each key As String In Me.GetKeys(GetKey(PREFIX_FROM_CANVAS))
                Dim refs As CanvasReferenceCollection = Me.GetObject(Of CanvasReferenceCollection)(key)
                If refs.Any(Function(ref) ref.FolderID.HasValue AndAlso ref.FolderID.Value = folderID) Then
                    Me.RemoveObject(key)
                End If
            Next
            ClearReferences()

        End SyncLock

    End Sub

    ''' <summary>
    ''' Clears the references from the specified script.
    ''' </summary>
    ''' <param name="scriptID">The script ID.</param>
    Public Sub ClearReferencesFromScripts(ByVal scriptID As Guid)
        SyncLock Me.CacheLock
            For Each key As String In Me.GetKeys(GetKey(PREFIX_FROM_SCRIPTS))
                Dim refs As ScriptReferenceCollection = Me.GetObject(Of ScriptReferenceCollection)(key)
                ' An entry is dropped when the given script appears among the scripts it lists.
                If refs.Any(Function(ref) ref.ID = scriptID) Then
                    Me.RemoveObject(key)
                End If
            Next
            ClearReferences()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears all references to the specified script.
    ''' </summary>
    ''' <param name="scriptID">The script ID.</param>
    Public Sub ClearReferencesToScripts(ByVal scriptID As Guid)
        SyncLock Me.CacheLock
            ' The script's own entry is removed first, so the lookup below reloads its list from
            ' the database instead of returning the cached one, and caches it again.
            Me.RemoveObject(GetKey(PREFIX_TO_SCRIPTS, scriptID))
            ' Each script that this one refers to has its FromScripts list dropped, since that
            ' list may name this script.
            For Each ref As ScriptReferenceDTO In GetReferencesToScripts(scriptID)
                Me.RemoveObject(GetKey(PREFIX_FROM_SCRIPTS, ref.ID))
            Next
            ClearReferences()
        End SyncLock
    End Sub

    Public Function GetReferences(ByVal scriptIDs As GuidCollection, ByVal getRefs As Func(Of GuidCollection, ScriptReferencesDTO)) As ScriptReferencesDTO
        ' Sorting reorders the caller's collection and makes the key independent of order: IDs B
        ' then A and IDs A then B both give the key data "A;B;" and share one entry.
        scriptIDs.Sort()
        Dim keyData As New StringBuilder()
        For Each scriptID As Guid In scriptIDs
            keyData.Append(scriptID.ToString()).Append(";")
        Next
        Dim key As String = GetKey(PREFIX_REFERENCES, keyData.ToString())
        ' getRefs supplies the value when this key has no entry, and it receives the sorted
        ' collection.
        Return Me.GetObject(Of ScriptReferencesDTO)(key, Function() getRefs(scriptIDs))
    End Function

    ''' <summary>
    ''' Gets the references from canvas.
    ''' </summary>
    ''' <param name="scriptID">The script ID.</param>
    Public Function GetReferencesFromCanvas(ByVal scriptID As Guid) As CanvasReferenceCollection
        Dim key As String = GetKey(PREFIX_FROM_CANVAS, scriptID)
        ' The database query runs only when the key has no entry. Its result then serves every
        ' caller until it is cleared or expires.
        Return Me.GetObject(Of CanvasReferenceCollection)(key, Function() RuleScript.GetReferencesFromCanvas(scriptID))
    End Function

    ''' <summary>
    ''' Gets the references from scripts.
    ''' </summary>
    ''' <param name="scriptID">The script ID.</param>
    Public Function GetReferencesFromScripts(ByVal scriptID As Guid) As ScriptReferenceCollection
        Dim key As String = GetKey(PREFIX_FROM_SCRIPTS, scriptID)
        Return Me.GetObject(Of ScriptReferenceCollection)(key, Function() RuleScript.GetReferencesFromScripts(scriptID))
    End Function

    ''' <summary>
    ''' Gets the references to scripts.
    ''' </summary>
    ''' <param name="scriptID">The script ID.</param>
    Public Function GetReferencesToScripts(ByVal scriptID As Guid) As ScriptReferenceCollection
        Dim key As String = GetKey(PREFIX_TO_SCRIPTS, scriptID)
        Return Me.GetObject(Of ScriptReferenceCollection)(key, Function() RuleScript.GetReferencesToScripts(scriptID))
    End Function

    ''' <summary>
    ''' gets the type-safe key for the specified arguments
    ''' </summary>
    Private Overloads Function GetKey(ByVal ParamArray args() As Object) As String
        ' Every key in this class is built here with the RuleScript type, so the prefixes stored
        ' by the getters match the ones searched by GetKeys.
        Return MyBase.GetKey(Of RuleScript)(args)
    End Function

End Class
End Namespace
