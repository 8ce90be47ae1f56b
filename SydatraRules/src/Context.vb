' Holds the state a rule run works in. RuleSource carries a script's name and text. Context
' gathers the call, exception, argument-depth and scope stacks, plus the scoped collections for
' functions, procedures, lists, variables, maps, JSON tokens and XML elements. ContextValues is
' the keyed store of values the host supplies. Hosts fill values through the default Value
' property or Values, then read them back with Alerts and Errors after a run. GetContextLists and
' GetContextVariables check those values against the global scope, so a caller can see which
' entries back context-flagged declarations and with which DataType.
Imports System.IO
Imports System.Collections.Generic
Imports System.Collections
Imports Sydatra.Logging
Imports Sydatra.Rules.Internals

Public NotInheritable Class RuleSource

    Public ReadOnly Property ID As Guid?
    Public ReadOnly Property Name As String
    Public ReadOnly Property Content As String

    ''' <summary>
    ''' ID may be Nothing; the file-based constructor below always leaves it that way.
    ''' </summary>
    Public Sub New(id As Guid?, name As String, content As String)
        Me.ID = id
        Me.Name = name
        Me.Content = content
    End Sub

    ''' <summary>
    ''' Name is the file name without folder or extension, so "rules\orders.rule" becomes "orders".
    ''' ReadAllText throws if the file is missing or cannot be read.
    ''' </summary>
    Public Sub New(filePath As String)

        Me.Name = Path.GetFileNameWithoutExtension(filePath)

        Me.Content = File.ReadAllText(filePath)

    End Sub

End Class

Public Class Context
    ''' <summary>
    ''' This logger is shared by every Context. Its name is the namespace of RuleEngine with
    ''' ".Trace" appended, and Trace writes to it only while IsTraceEnabled is set.
    ''' </summary>
    Private Shared ReadOnly TraceLog As ILog = LogManager.GetLogger(GetType(RuleEngine).Namespace & ".Trace")

    Friend ReadOnly CallStack As New CallStack

    Friend ReadOnly Exceptions As New ExceptionStack

    Friend ReadOnly ArgDepth As New DepthStack

    Friend ReadOnly ScopeStack As New ScopeStack(Me)

    Friend ReadOnly Functions As New ScopedFunctions(Me)
    Friend ReadOnly Procedures As New ScopedProcedures(Me)

    Friend ReadOnly Lists As New ScopedListTerms(Me)
    Friend ReadOnly Variables As New ScopedVariables(Me)
    Friend ReadOnly Maps As New ScopedMaps(Me)
    Friend ReadOnly JTokens As New ScopedJTokens(Me)
    Friend ReadOnly XElements As New ScopedXElements(Me)

    Friend ReadOnly StopWatches As New StopwatchMap

    Private _scriptName As String

    Private _Alerts As New List(Of String)
    Private _Errors As New List(Of String)

    Private _Values As New ContextValues

    Private _IsTraceEnabled As Boolean

    ''' <summary>
    ''' The lists are handed out directly, so callers add to or clear them in place; HasAlerts and
    ''' HasErrors only test their counts.
    ''' </summary>
    Public ReadOnly Property Alerts As List(Of String)
        Get
            Return Me._Alerts
        End Get
    End Property

    Public ReadOnly Property Errors As List(Of String)
        Get
            Return Me._Errors
        End Get
    End Property

    Public ReadOnly Property HasAlerts As Boolean
        Get
            Return (Me.Alerts.Count > 0)
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return (Me.Errors.Count > 0)
        End Get
    End Property

    Public Property ScriptName As String
        Get
            Return Me._scriptName
        End Get
        Friend Set(value As String)
            Me._scriptName = value
        End Set
    End Property

    ''' <summary>
    ''' This indexer can only be written. ctx("limit") = 10 stores 10 under "limit" in Values and
    ''' replaces any earlier value. Reading goes through Values.GetValue or the Friend TryGetValue.
    ''' </summary>
    Default Public WriteOnly Property Value(key As String) As Object
        Set(value As Object)
            Me.Values.SetValue(key, value)
        End Set
    End Property

    Public ReadOnly Property Values As ContextValues
        Get
            Return Me._Values
        End Get
    End Property

    Friend Property IsTraceEnabled As Boolean
        Get
            Return Me._IsTraceEnabled
        End Get
        Set(value As Boolean)
            Me._IsTraceEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a key only when it appears in Values and also names a context-flagged list in the
    ''' global scope. A value with no such list, or a context list with no value, is left out.
    ''' </summary>
    Public Function GetContextLists() As Dictionary(Of String, DataType)

        Dim dataTypes As New Dictionary(Of String, DataType)
        Dim listMap As ListTermMap = Me.ScopeStack.GlobalScope.Lists

        For Each val As KeyValuePair(Of String, Object) In Me.Values

            Dim list As IListTerm = Nothing
            ' For example, if Values holds "orders" and "limit" and the global scope has a context
            ' list "orders", the result holds only "orders" with that list's DataType.
            If (listMap.GetObject(val.Key, list)) AndAlso (list.IsContext) Then
                dataTypes(val.Key) = list.DataType
            End If

        Next

        Return dataTypes

    End Function

    ''' <summary>
    ''' Does the same check as GetContextLists, but against the global variable map and each
    ''' variable's IsContext flag.
    ''' </summary>
    Public Function GetContextVariables() As Dictionary(Of String, DataType)

        Dim dataTypes As New Dictionary(Of String, DataType)
        Dim variableMap As VariableMap = Me.ScopeStack.GlobalScope.Variables

        For Each val As KeyValuePair(Of String, Object) In Me.Values

            Dim variable As IVariable = Nothing
            If (variableMap.GetObject(val.Key, variable)) AndAlso (variable.IsContext) Then
                dataTypes(val.Key) = variable.DataType
            End If

        Next

        Return dataTypes

    End Function

    Friend Sub Trace(node As TreeNode)
        ' Each entry reads as "keyword (source, line n)" for the node being run.
        If (Me.IsTraceEnabled) Then TraceLog.InfoFormat("{0} ({1}, line {2})", node.Keyword, node.SourceName, node.SourceLine)
    End Sub

End Class

''' <summary>
''' The store is a Dictionary created without a comparer, so keys are matched ordinally and with
''' case: "Limit" and "limit" are separate entries.
''' </summary>
Public NotInheritable Class ContextValues
    Implements IEnumerable(Of KeyValuePair(Of String, Object))

    Private ReadOnly Values As Dictionary(Of String, Object)

    Friend Sub New()
        Me.Values = New Dictionary(Of String, Object)
    End Sub

    ''' <summary>
    ''' Throws KeyNotFoundException when the key is absent; TryGetValue is the way to probe for a
    ''' key.
    ''' </summary>
    Public Function GetValue(key As String) As Object
        Return Me.Values.Item(key)
    End Function

    Public Sub SetValue(key As String, value As Object)
        Me.Values.Item(key) = value
    End Sub

    ''' <summary>
    ''' Merges the pairs into the store: matching keys are overwritten and all other existing
    ''' entries stay.
    ''' </summary>
    Public Sub SetValues(pairs As IDictionary(Of String, Object))
        For Each pair As KeyValuePair(Of String, Object) In pairs
            Me.SetValue(pair.Key, pair.Value)
        Next
    End Sub

    ''' <summary>
    ''' Reads the other instance's private dictionary directly and merges it the same way.
    ''' </summary>
    Public Sub SetValues(ctx As ContextValues)
        For Each val As KeyValuePair(Of String, Object) In ctx.Values
            Me.SetValue(val.Key, val.Value)
        Next
    End Sub

    ''' <summary>
    ''' Returns False when the key was not present.
    ''' </summary>
    Friend Function Remove(key As String) As Boolean
        Return Me.Values.Remove(key)
    End Function

    Friend Function TryGetValue(key As String, ByRef value As Object) As Boolean
        Return Me.Values.TryGetValue(key, value)
    End Function

    ''' <summary>
    ''' Returns False both when the key is missing and when the stored value is not a T. A stored
    ''' Nothing also gives False, because TypeOf Nothing Is T is False. On False, val keeps whatever
    ''' the caller passed in.
    ''' </summary>
    Friend Function TryGetValue(Of T As Class)(key As String, ByRef val As T) As Boolean

        Dim value As Object = Nothing
        If (Me.TryGetValue(key, value)) Then
            If (TypeOf (value) Is T) Then
                val = CType(value, T)
                Return True

            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Hands out the dictionary's own enumerator, so changing the store while enumerating it throws
    ''' InvalidOperationException.
    ''' </summary>
    Private Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, Object)) Implements IEnumerable(Of KeyValuePair(Of String, Object)).GetEnumerator
        Return Me.Values.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator()
    End Function

End Class
