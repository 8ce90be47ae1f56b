' Base for factories that build actions from tree nodes. It stores bounds on a node's sub-actions
' next to the sub-term bounds kept by the base factory, and TryCreate checks all of them before
' handing the node to the subclass's Create. It also keeps a per-factory table of local action
' keywords, each with the range of sub-action positions it may occupy and the factory that builds
' it. Subclasses fill the table through RegisterLocalAction, and other code in the assembly
' queries it with IsLocalAction.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace Internals
    Public MustInherit Class ActionFactory
        Inherits FactoryBase

        Private _onlyLocalActions As Boolean
        ''' <summary>
        ''' Keyed by keyword with the dictionary's default comparer; registering the same keyword
        ''' twice makes Add throw.
        ''' </summary>
        Private ReadOnly LocalActions As New Dictionary(Of String, LocalAction)


        Protected Sub New(minSubTerms As Integer, maxSubTerms As Integer, minSubActions As Integer, maxSubActions As Integer)
            MyBase.New(minSubTerms, maxSubTerms)
            _MinSubActions = minSubActions
            _MaxSubActions = maxSubActions
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Protected Sub New(keyword As String, Optional minSubTerms As Integer = 0, Optional maxSubTerms As Integer = 0, Optional minSubActions As Integer = 0, Optional maxSubActions As Integer = 0)
            MyBase.New(keyword, minSubTerms, maxSubTerms)
            _MinSubActions = minSubActions
            _MaxSubActions = maxSubActions
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Protected Sub New(keyword As String, aliases As String(), Optional minSubTerms As Integer = 0, Optional maxSubTerms As Integer = 0, Optional minSubActions As Integer = 0, Optional maxSubActions As Integer = 0)
            MyBase.New(keyword, aliases, minSubTerms, maxSubTerms)
            _MinSubActions = minSubActions
            _MaxSubActions = maxSubActions
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Public Overridable Sub BeforeCreate(node As TreeNode, element As XElement)
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Public MustOverride Function Create(node As TreeNode) As Action

        ' >>>>>>>>>>>>>>>>>>>>>>

        Public ReadOnly Property MinSubActions As Integer

        ' >>>>>>>>>>>>>>>>>>>>>>

        Public ReadOnly Property MaxSubActions As Integer

        ' >>>>>>>>>>>>>>>>>>>>>>

        Protected Sub RegisterLocalAction(keyword As String, Optional factory As ActionFactory = Nothing)
            ' The default range covers every sub-action slot: with MaxSubActions = 3 the indices
            ' are 0 to 2, and with MaxSubActions = 0 the range is 0 to -1, so no index is valid.
            RegisterLocalAction(keyword, 0, MaxSubActions - 1, factory)
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Protected Sub RegisterLocalAction(keyword As String, minIndex As Integer, maxIndex As Integer, Optional factory As ActionFactory = Nothing)
            LocalActions.Add(keyword, New LocalAction(minIndex, maxIndex, factory))
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Function IsLocalAction(keyword As String, Optional ByRef def As LocalAction = Nothing) As Boolean
            ' On a miss, def is set to Nothing and False is returned.
            Return LocalActions.TryGetValue(keyword, def)
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

        Protected Friend Property OnlyLocalActions As Boolean
            Get
                Return _onlyLocalActions
            End Get
            Protected Set(value As Boolean)
                _onlyLocalActions = value
            End Set
        End Property

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Function TryCreate(node As TreeNode) As Action
            ' Checks run in this order, sub-terms before sub-actions, so a node failing both
            ' reports only the sub-term error; Create runs only once all four bounds hold.
            If node.SubTerms.Count < MinSubTerms Then
                Throw New RuleException(node, My.Resources.ERR_ACTION_TOO_FEW_SUB_TERMS, node.Keyword, MinSubTerms)
            End If
            If node.SubTerms.Count > MaxSubTerms Then
                ' A zero maximum gets its own message, saying sub-terms are not allowed at all
                ' rather than quoting a limit of 0.
                If MaxSubTerms = 0 Then Throw New RuleException(node, My.Resources.ERR_SUB_TERMS_NOT_ALLOWED, node.Keyword)
                Throw New RuleException(node, My.Resources.ERR_ACTION_TOO_MANY_SUB_TERMS, node.Keyword, MaxSubTerms)
            End If
            If node.SubActions.Count < MinSubActions Then
                Throw New RuleException(node, My.Resources.ERR_ACTION_TOO_FEW_SUB_ACTIONS, node.Keyword, MinSubActions)
            End If
            If node.SubActions.Count > MaxSubActions Then
                If MaxSubActions = 0 Then Throw New RuleException(node, My.Resources.ERR_SUB_ACTIONS_NOT_ALLOWED, node.Keyword)
                Throw New RuleException(node, My.Resources.ERR_ACTION_TOO_MANY_SUB_ACTIONS, node.Keyword, MaxSubActions)
            End If
            Return Create(node)
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

    End Class

End Namespace
