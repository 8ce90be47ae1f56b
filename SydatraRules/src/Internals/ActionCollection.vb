' Holds a rule node's child actions and lets callers pick them out by keyword. The indexers return
' lazy filtered views. Inside the assembly, callers can instead get a checked list, which raises a
' RuleException naming the parent node when the match count falls outside the given bounds.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Namespace Internals
    Public NotInheritable Class ActionCollection
        Inherits List(Of Action)

        Friend Sub New()
        End Sub

        Default Public Overloads ReadOnly Property Item(keyword As String) As IEnumerable(Of Action)
            Get
                Return GetActions(keyword)
            End Get
        End Property

        ' >>>>>>>>>>>>>>>>>>>>>>

        Default Public Overloads ReadOnly Property Item(keywords() As String) As IEnumerable(Of Action)
            Get
                Return GetActions(keywords)
            End Get
        End Property

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Function GetAction(node As TreeNode, keyword As String, Optional required As Boolean = True) As Action
            ' Required means exactly one match (min 1, max 1), so First always finds an item;
            ' otherwise zero or one match is allowed and FirstOrDefault gives Nothing when none
            ' matches.
            If required Then
                Return GetActions(node, keyword, 1, 1).First
            Else
                Return GetActions(node, keyword, 0, 1).FirstOrDefault
            End If
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Function GetActions(node As TreeNode, keyword As String, Optional min As Integer = 0, Optional max As Integer = Integer.MaxValue) As List(Of Action)
            ' Materialised once so that the count tested against min and max comes from the same
            ' set that is returned.
            Dim col As List(Of Action) = GetActions(keyword).ToList
            Dim count As Integer = col.Count
            If count < min Then
                Throw New RuleException(node, My.Resources.ERR_LOCAL_TOO_FEW_SUB_ACTIONS, node.Keyword, min, keyword)
            End If
            If count > max Then
                Throw New RuleException(node, My.Resources.ERR_LOCAL_TOO_MANY_SUB_ACTIONS, node.Keyword, max, keyword)
            End If
            Return col
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

        Private Function GetActions(keyword As String) As IEnumerable(Of Action)
            ' Deferred Where: the result reflects the list's contents at the time it is
            ' enumerated, not at the time it is requested.
            Return Me.Where(Function(item) (keyword = item.Keyword))
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

        Private Function GetActions(keywords() As String) As IEnumerable(Of Action)
            Return Me.Where(Function(item) (keywords.Contains(item.Keyword)))
        End Function

    End Class

End Namespace
