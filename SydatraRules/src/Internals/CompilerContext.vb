' Carries per-source state while rule sources are compiled. A root context is made from one
' source, and AddReference creates a child for each referenced source. Each child shares the
' root's alias expander and JSON nesting stack, so aliases defined in any source of the tree are
' visible to all of them. The parent chain lets IsRecursive detect a source that references
' itself, either directly or through other sources.
Imports System.Collections.Generic
Namespace Internals
    Public NotInheritable Class CompilerContext

        Private ReadOnly Aliases As Lazy(Of AliasExpander)
        Private ReadOnly JsonUsing As Lazy(Of Stack(Of Boolean))

        Private ReadOnly Parent As CompilerContext
        Private ReadOnly References As New Dictionary(Of String, CompilerContext)(StringComparer.OrdinalIgnoreCase)

        Private _SourceID As Guid?
        Private _SourceName As String

        Friend ReadOnly Property SourceID As Guid?
            Get
                Return _SourceID
            End Get
        End Property

        Friend ReadOnly Property SourceName As String
            Get
                Return _SourceName
            End Get
        End Property

        Friend Sub New(source As RuleSource)
            _SourceID = source.ID
            _SourceName = source.Name
            Aliases = New Lazy(Of AliasExpander)(Function() New AliasExpander, False)
            JsonUsing = New Lazy(Of Stack(Of Boolean))(False)
        End Sub

        Private Sub New(source As RuleSource, parent As CompilerContext)
            Me.Parent = parent
            _SourceID = source.ID
            _SourceName = source.Name
            Me.Aliases = parent.Aliases
            Me.JsonUsing = parent.JsonUsing
            ' Registers the child under its source name, ignoring case; a later reference with the
            ' same name replaces the earlier entry.
            parent.References(SourceName) = Me
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Public Function AddReference(source As RuleSource) As CompilerContext
            Dim tmp As New CompilerContext(source, Me)
            Return tmp
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

        Public Function IsRecursive(name As String) As Boolean
            If String.Equals(Me.SourceName, name, StringComparison.OrdinalIgnoreCase) Then Return True
            If Me.Parent IsNot Nothing Then Return Me.Parent.IsRecursive(name)
            Return False
        End Function


        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Sub DefineAlias(node As TreeNode, name As String, value As String)
            Me.Aliases.Value.Define(node, name, value)
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Function ExpandAliases(node As TreeNode, text As String) As String
            ' When no alias has been defined, the expander was never created, so the text is
            ' returned as is.
            If Aliases.IsValueCreated Then
                Return Aliases.Value.Expand(node, text)
            End If
            Return text
        End Function

        Friend Sub BeginUsingJSON()
            ' The stack only ever holds True and acts as a nesting counter; each BeginUsingJSON
            ' must be matched by an EndUsingJSON, since popping an empty Stack throws
            ' InvalidOperationException.
            JsonUsing.Value.Push(True)
        End Sub

        Friend Sub EndUsingJSON()
            JsonUsing.Value.Pop()
        End Sub

        Friend Function IsUsingJSON() As Boolean
            Return JsonUsing.IsValueCreated AndAlso JsonUsing.Value.Count > 0
        End Function

    End Class

End Namespace
