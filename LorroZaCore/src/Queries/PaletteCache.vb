Option Explicit On
Option Infer Off
Option Strict On

Imports Sydatra.Core.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Settings
Imports System.Runtime.Caching

Namespace Queries

    ''' <summary>
    ''' This class is a process-wide cache for palettes and XML models, and its keys begin with a
    ''' type's full name and a bar. Clear() with no arguments removes only keys for AnchoredPalette,
    ''' ExpandedPalette and ListDataPalette, so template palettes that GetPalette stores under
    ''' QueryPalette keys stay.
    ''' </summary>
    Public NotInheritable Class PaletteCache : Inherits CacheManager

        '******************************************************************************
        'PaletteCache Constants
        '******************************************************************************
        Private Const CACHE_EXPIRATION_ABSOLUTE As String = "core.query.cache.absolute.expiration"
        ''' <summary>
        ''' Both settings are in seconds; 3600 gives one hour.
        ''' </summary>
        Private Const CACHE_EXPIRATION_SLIDING As String = "core.query.cache.sliding.expiration"

        '******************************************************************************
        'PaletteCache.CachePrefixes
        '******************************************************************************
        Private Shared ReadOnly CachePrefixes As String() = _
            {
                String.Concat(GetType(AnchoredPalette).FullName, "|"), _
                String.Concat(GetType(ExpandedPalette).FullName, "|"), _
                String.Concat(GetType(ListDataPalette).FullName, "|")
            }

        '******************************************************************************
        'PaletteCache.Instance Property
        '******************************************************************************
        Public Shared ReadOnly Property Instance As PaletteCache
            Get
                ' All callers share this one instance and its locks.
                Return _Instance
            End Get
        End Property
        ''' <summary>
        ''' The single instance is created when the type initialises, and the private constructor
        ''' prevents any other.
        ''' </summary>
        Private Shared _Instance As PaletteCache = New PaletteCache

        '******************************************************************************
        'New Overload
        '******************************************************************************
        Private Sub New()
        End Sub

        '******************************************************************************
        'PaletteCache.Clear Method
        '******************************************************************************
        Public Sub Clear()

            'Sync
            SyncLock Me.CacheLock

                'Loop through the keys and remove the corresponding object
                For Each key As String In GetKeys(CachePrefixes)

                    'Sync
                    SyncLock GetLock(key)

                        'Remove the object
                        RemoveObject(key)

                    End SyncLock 'End lock on key

                Next 'key

            End SyncLock 'End of lock

        End Sub

        '******************************************************************************
        'PaletteCache.Clear Method
        '
        'Called when a global setting is changed that is forcing fields to be added or
        'removed in a list (removes palettes for the form or type).
        '******************************************************************************
        Public Sub Clear(ByVal grp As SearchGroup)

            'Is this a document type group?
            If grp.DocTypeID IsNot Nothing Then
                ' A group that has both IDs clears only its document type.
                Me.ClearDocType(grp.DocTypeID.Value)
            ElseIf grp.EntTypeID IsNot Nothing Then
                ' A group with neither ID clears nothing.
                Me.ClearEntType(grp.EntTypeID.Value)
            End If

        End Sub

        '******************************************************************************
        'PaletteCache.Clear Method
        '
        'Called when a global setting is changed that is forcing fields to be added or
        'removed in a list (removes palettes for the form or type).
        '******************************************************************************
        Public Sub Clear(ByVal grps As IEnumerable(Of SearchGroup))

            'Loop through all groups and call single object clear function
            For Each grp As SearchGroup In grps

                ' Groups are cleared one by one, and a repeated group just repeats the removal.
                Me.Clear(grp)

            Next

        End Sub

        '******************************************************************************
        'PaletteCache.Clear Method
        '
        ' Remove the listdata model for the specified extension from the cache so that
        ' it gets reloaded when the list is accessed.
        '******************************************************************************
        Public Sub Clear(ByVal lexID As Integer?)

            'Is there an extension ID?
            If lexID IsNot Nothing Then
                ' Nothing is a no-op.
                Me.ClearListDataModel(lexID.Value)
            End If

        End Sub

        '**************************************************************************
        'PaletteCache.GetPalette Method
        '**************************************************************************
        Friend Function GetPalette(ByVal path As String, _
                                   ByVal factory As Func(Of QueryPalette)) As QueryPalette

            'Get the palette key
            Dim key As String = GetKey(Of QueryPalette)(path)

            'Get the object from the cache
            Dim palette As QueryPalette = GetObject(Of QueryPalette)(key)

            'If the object is not found then create a new one
            If palette Is Nothing Then

                'Get the lock to protect palette creation
                SyncLock GetLock(key)

                    'Check again in case another thread created it
                    palette = GetObject(Of QueryPalette)(key)

                    'Proceed if not found
                    If palette Is Nothing Then

                        'Create a new one
                        palette = factory()

                        'Get the cache policy
                        Dim policy As CacheItemPolicy = GetPolicy()

                        'One hour sliding expiration unless an absolute expiration is set
                        If policy.AbsoluteExpiration = ObjectCache.InfiniteAbsoluteExpiration Then
                            policy.SlidingExpiration = New TimeSpan(1, 0, 0)
                        End If

                        'Add the palette to the cache
                        SetObject(key, palette, policy)

                    End If

                End SyncLock

            End If

            'Return the palette
            Return palette

        End Function

        '******************************************************************************
        'PaletteCache.GetPolicy Method (Overrides)
        '******************************************************************************
        Protected Overrides Function GetPolicy() As CacheItemPolicy

            'Get the base cache policy
            Dim policy As CacheItemPolicy = MyBase.GetPolicy()

            'Get the expiration time from the settings
            Dim expiration As Integer = SystemSetting.GetIntegerValue(CACHE_EXPIRATION_ABSOLUTE)

            'Use absolute expiration if set, otherwise check sliding
            If expiration > 0 Then
                ' Absolute expiration takes priority, and sliding is not read when it is positive.
                ' A value of 600 expires the entry ten minutes after insertion, measured in local
                ' time.
                policy.AbsoluteExpiration = DateTime.Now.Add(New TimeSpan(0, 0, expiration))
            Else

                'Get the sliding expiration time
                expiration = SystemSetting.GetIntegerValue(CACHE_EXPIRATION_SLIDING)

                'set it it exists
                If expiration > 0 Then
                    ' A zero or negative value leaves the base policy untouched.
                    policy.SlidingExpiration = New TimeSpan(0, 0, expiration)
                End If

            End If

            'Return the policy
            Return policy

        End Function

        '******************************************************************************
        'PaletteCache.IsEnabled Method (Overrides)
        '******************************************************************************
        Protected Overrides Function IsEnabled() As Boolean

            'Check the expiration
            If SystemSetting.GetIntegerValue(CACHE_EXPIRATION_ABSOLUTE) > 0 OrElse _
               SystemSetting.GetIntegerValue(CACHE_EXPIRATION_SLIDING) > 0 Then
                ' Caching counts as enabled when either expiration setting is positive.
                Return True
            Else
                ' When both settings are zero or negative, IsEnabled reports False.
                Return False
            End If

        End Function

        '******************************************************************************
        'PaletteCache.ClearDocType Method
        '
        'Removes the cached palettes for a document type
        '******************************************************************************
        Private Sub ClearDocType(ByVal docTypeID As Integer)

            'The exact prefix for expanded palettes
            Dim expandedPrefix As String = String.Format("{0}|{1}|{2}|", _
                                                         GetType(ExpandedPalette).FullName, _
                                                         "DocumentType", _
                                                         docTypeID)

            'We only want the datamodel key
            Dim anchoredPrefix As String = String.Format("{0}|", _
                                                         GetType(AnchoredPalette).FullName)

            'Sync
            SyncLock Me.CacheLock

                'Loop through each key in the cache
                For Each key As String In GetKeys()

                    'Remove based on whether we're dealing with an anchored or expanded palette
                    Dim remove As Boolean = False

                    'If the key is on the list then remove
                    If key.StartsWith(expandedPrefix) Then
                        ' The trailing bar in the prefix keeps ID 1 from matching a key for ID 12.
                        remove = True
                    ElseIf key.StartsWith(anchoredPrefix) AndAlso _
                           Me.ContainsDocType(key, docTypeID) Then
                        ' Anchored keys list their types inside the key, so each one is parsed
                        ' rather than prefix-matched.
                        remove = True
                    End If

                    'Provided need to remove and it already exists, remove it
                    If remove Then

                        ' The per-key lock is always taken inside CacheLock, the same order
                        ' Clear() uses, so the two cannot wait on each other.
                        SyncLock GetLock(key)
                            Me.RemoveObject(key)
                        End SyncLock

                    End If

                Next

            End SyncLock

        End Sub

        '******************************************************************************
        'PaletteCache.ClearEntType Method
        '
        'Removes the cached palettes for an entity type
        '******************************************************************************
        Private Sub ClearEntType(ByVal entTypeID As Integer)

            'The exact prefixes for both expanded and list data palettes
            Dim expandedPrefix As String = String.Format("{0}|{1}|{2}|", _
                                                         GetType(ExpandedPalette).FullName, _
                                                         "EntityType", _
                                                         entTypeID)

            ' GetPalette builds ListDataPalette keys with the entity type first, so this prefix
            ' drops every form palette of that type.
            Dim listDataPrefix As String = String.Format("{0}|{1}|{2}|", _
                                                         GetType(ListDataPalette).FullName, _
                                                         "EntityType", _
                                                         entTypeID)

            'We only want the datamodel key
            Dim anchoredPrefix As String = String.Format("{0}|", _
                                                         GetType(AnchoredPalette).FullName)

            'Sync
            SyncLock Me.CacheLock

                'Loop through each key in the cache
                For Each key As String In GetKeys()

                    'Remove based on whether we're dealing with an anchored or expanded palette
                    Dim remove As Boolean = False

                    'If the key is on the list then remove
                    If key.StartsWith(expandedPrefix) OrElse _
                       key.StartsWith(listDataPrefix) Then
                        ' This removes both the entity-type data model and every list-data form
                        ' palette built on it.
                        remove = True
                    ElseIf key.StartsWith(anchoredPrefix) AndAlso _
                           Me.ContainsEntType(key, entTypeID) Then
                        ' This matches anchored keys whose entity-type list contains the ID.
                        remove = True
                    End If

                    'Provided need to remove and it already exists, remove it
                    If remove Then

                        ' The lock order is CacheLock then key lock, as elsewhere.
                        SyncLock GetLock(key)
                            Me.RemoveObject(key)
                        End SyncLock

                    End If

                Next

            End SyncLock

        End Sub

        '******************************************************************************
        'PaletteCache.ClearListDataModel Method
        '
        'Removes the cached list data model for an extension
        '******************************************************************************
        Private Sub ClearListDataModel(ByVal lexID As Integer)

            'Get the key ID
            Dim key As String = GetKey(Of ExpandedPalette)("Extension", lexID)

            'Sync and remove - don't care if it exists or not
            SyncLock Me.CacheLock
                ' Only the extension's XML model is removed. ListDataPalette entries built from it
                ' stay until their entity type is cleared or they expire.
                Me.RemoveObject(key)
            End SyncLock

        End Sub

        '******************************************************************************
        'PaletteCache.ContainsDocType Method
        '
        'Checks for doc type signature in palette anchored key
        '******************************************************************************
        Private Function ContainsDocType(ByVal key As String, _
                                         ByVal docTypeID As Integer) As Boolean

            'Split by bar
            Dim idx As String() = key.Split("|"c)

            'Should have at least three
            If idx.Length < 3 Then Return False

            'Entity and Doc types are part of index 2
            If idx(2).Length = 0 Then Return False
            ' The third bar-separated field holds "entity types;document types". For example,
            ' "3:4,5;7,9" means entity types 3, 4 and 5 and document types 7 and 9.
            Dim ids As String() = idx(2).Split(";"c)

            'Should have at least two
            If ids.Length < 2 Then Return False

            'Doc types are the 2nd part of the index
            If ids(1).Length = 0 Then Return False
            ' An empty document-type part returns False before this point.
            Dim types As String() = ids(1).Split(","c)

            'Now just need to look for doc type id
            For Each type As String In types

                'Try to parse and compare
                Dim id As Integer = 0
                ' Non-numeric parts fail TryParse and are skipped rather than throwing.
                If Integer.TryParse(type, id) AndAlso docTypeID = id Then Return True

            Next

            'If we made it this far then it wasn't found
            Return False

        End Function

        '******************************************************************************
        'PaletteCache.ContainsEntType Method
        '
        'Checks for entity type signature in palette anchored key
        '******************************************************************************
        Private Function ContainsEntType(ByVal key As String, _
                                         ByVal entTypeID As Integer) As Boolean

            'Split by bar
            Dim idx As String() = key.Split("|"c)

            'Should have at least three
            If idx.Length < 3 Then Return False

            'Entity and Doc types are part of index 2
            If idx(2).Length = 0 Then Return False

            'Entity types are the first part of the index
            Dim types As String() = idx(2).Split(";"c)(0).Split(":"c)

            'Entity types will be looped through one at a time (there should be only one but test in case)
            For Each type1 As String In types

                'Will need item in comma-del list
                For Each type2 As String In type1.Split(","c)

                    'Try to parse and compare
                    Dim id As Integer = 0
                    ' Both ":" and "," separate entity-type IDs, so "3:4,5" matches 3, 4 and 5.
                    If Integer.TryParse(type2, id) AndAlso entTypeID = id Then Return True

                Next

            Next

            'If we made it this far then it wasn't found
            Return False

        End Function

    End Class 'PaletteCache

End Namespace
