' Caches, per tag and for an hour, the decisions and named expressions that refer to that tag.
' Each entry's key joins a prefix with the tag's Id. The Get methods fill entries from Tag on a
' miss. The Clear methods scan every entry under a prefix and drop those whose references include
' the changed decision, process or expression, so the next Get rebuilds them.
Imports Sydatra.Core
Imports Sydatra.Core.Internals

Namespace Tags

    ''' <summary>
    ''' Provides quick access to infrequently-changed Tag reference data.
    ''' </summary>
    Public NotInheritable Class TagReferenceCache
        Inherits CacheManager

        ''' <summary>
        ''' Decision and process clears both scan this prefix, because process IDs are read from the
        ''' decision reference entries.
        ''' </summary>
        Private Const PREFIX_FROM_DECISIONS As String = "FromDecisions"
        Private Const PREFIX_FROM_EXPRESSIONS As String = "FromExpressions"

        ''' <summary>
        ''' Gets the singleton instance of this type.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New TagReferenceCache

#Region " Configuration "

        ''' <summary>
        ''' Initializes a new instance of the TagReferenceCache class.
        ''' </summary>
        Private Sub New()
            MyBase.New(New TimeSpan(1, 0, 0))
        End Sub

#End Region

#Region " Cache Operations "

        Public Sub ClearReferencesFromDecision(decisionID As Integer)
            SyncLock CacheLock
                ' The key built from the prefix alone is given to GetKeys to list that prefix's
                ' entries. The whole scan runs inside CacheLock, so entries are examined and
                ' removed as one step.
                For Each key In MyBase.GetKeys(GetKey(PREFIX_FROM_DECISIONS))
                    Dim refs = MyBase.GetObject(Of LorroZa.Services.Processes.DecisionReferenceCollection)(key)
                    ' An entry is dropped when any reference in it names the decision, which
                    ' forces a fresh query for that tag on the next read.
                    If refs.Any(Function([ref]) [ref].DecisionID = decisionID) Then
                        MyBase.RemoveObject(key)
                    End If
                Next
            End SyncLock
        End Sub

        Public Sub ClearReferencesFromExpression(expressionID As Guid)
            SyncLock CacheLock
                For Each key In MyBase.GetKeys(GetKey(PREFIX_FROM_EXPRESSIONS))
                    Dim refs = MyBase.GetObject(Of LorroZa.Services.Expressions.ExpressionReferenceCollection)(key)
                    If refs.Any(Function([ref]) [ref].ID = expressionID) Then
                        MyBase.RemoveObject(key)
                    End If
                Next
            End SyncLock
        End Sub

        Public Sub ClearReferencesFromProcess(processID As Integer)
            SyncLock CacheLock
                For Each key In MyBase.GetKeys(GetKey(PREFIX_FROM_DECISIONS))
                    Dim refs = MyBase.GetObject(Of LorroZa.Services.Processes.DecisionReferenceCollection)(key)
                    If refs.Any(Function([ref]) [ref].ProcessID = processID) Then
                        MyBase.RemoveObject(key)
                    End If
                Next
            End SyncLock
        End Sub

        Public Function GetReferencesFromDecision(tag As Tag) As LorroZa.Services.Processes.DecisionReferenceCollection
            ' For example, a tag with Id g is stored under the key built from the "FromDecisions"
            ' prefix and g; on a miss, tag.GetReferencesFromDecisions runs.
            Dim key = GetKey(PREFIX_FROM_DECISIONS, tag.Id)
            Return MyBase.GetObject(Of LorroZa.Services.Processes.DecisionReferenceCollection)(key, Function() tag.GetReferencesFromDecisions())
        End Function

        Public Function GetReferencesFromExpression(tag As Tag) As LorroZa.Services.Expressions.ExpressionReferenceCollection
            Dim key = GetKey(PREFIX_FROM_EXPRESSIONS, tag.Id)
            ' On a miss this scans every named expression (see Tag.GetReferencesFromExpressions),
            ' which is why the result is cached.
            Return MyBase.GetObject(Of LorroZa.Services.Expressions.ExpressionReferenceCollection)(key, Function() tag.GetReferencesFromExpressions())
        End Function

        Private Overloads Function GetKey(ParamArray args() As Object) As String
            ' Every key is built with Tag as its type argument; only the prefix and Id separate
            ' decision entries from expression entries.
            Return MyBase.GetKey(Of Tag)(args)
        End Function

#End Region

    End Class

End Namespace
