' Stores named text aliases and replaces $(name) references in text with their values, expanding
' references inside alias values recursively. Define checks the name pattern and rejects
' duplicates regardless of case. Expand scans for references, and ExpandAlias looks up each name.
' Two pieces of state travel down the recursion: a Stack of visited names, used only to build the
' path shown in errors, and a References set of the aliases on the current chain, used to detect
' cycles. Unknown names and cycles raise the nested exception types, each tagged with the alias
' name and path.
Imports System.Collections.Generic

Namespace Internals
    Friend NotInheritable Class AliasExpander

        Private Const ALIAS_NAME = "AliasName"
        Private Const ALIAS_PATH = "AliasPath"
        Private Const NAME_PATTERN As String = "[A-Za-z][A-Za-z0-9\-]*" ' First character MUST be a letter
        Private ReadOnly NameRex As New System.Text.RegularExpressions.Regex($"^{NAME_PATTERN}$")
        ''' <summary>
        ''' Captures the name in group 1; e.g. "$(Host-1)" matches, while "$(1x)" does not because a
        ''' name must start with a letter, so it stays literal text.
        ''' </summary>
        Private ReadOnly TextRex As New System.Text.RegularExpressions.Regex($"\$\(({NAME_PATTERN})\)")
        ''' <summary>
        ''' This dictionary is locked in Define and ExpandAlias so that definitions and lookups do
        ''' not overlap.
        ''' </summary>
        Private ReadOnly Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Sub New()
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Sub Define(node As TreeNode, name As String, value As String)
            If Not NameRex.IsMatch(name) Then Throw New RuleException(node, My.Resources.ERR_ALIAS_NAME_INVALID)
            SyncLock Aliases
                If Aliases.ContainsKey(name) Then Throw New RuleException(node, My.Resources.ERR_ALIAS_NAME_EXISTS, name)
                Aliases(name) = value
            End SyncLock
        End Sub

        ' >>>>>>>>>>>>>>>>>>>>>>

        Friend Function Expand(node As TreeNode, text As String) As String
            ' Null, empty or whitespace text, and text with no reference, come back unchanged
            ' without allocating the recursion state.
            If String.IsNullOrWhiteSpace(text) Then Return text
            Dim match As System.Text.RegularExpressions.Match = TextRex.Match(text)
            If match.Success Then
                text = Expand(node, text, match, New Stack, New References)
            End If
            Return text
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

        Private Function Expand(node As TreeNode, text As String, match As System.Text.RegularExpressions.Match, stack As Stack, refs As References) As String
            Dim last As Int32 = 0
            Dim tmp As New Text.StringBuilder
            Do
                ' Copies the literal run between the previous match end and this match; e.g. text
                ' "a$(X)b" with X = "1" appends "a", then "1", then the tail "b" after the loop,
                ' giving "a1b".
                If match.Index <> last Then tmp.Append(text, last, match.Index - last)
                last = match.Index + match.Length
                Dim name As String = match.Groups(1).Value.Trim()
                Dim val As String = ExpandAlias(node, name, stack, refs)
                If val IsNot Nothing Then
                    tmp.Append(val)
                Else
                    ' An alias defined with a Nothing value leaves the original $(name) reference
                    ' in place.
                    tmp.Append(match.Value)
                End If
                match = match.NextMatch()
            Loop While match.Success
            ' Append remaining ...
            If last < text.Length Then tmp.Append(text, last, text.Length - last)
            Return tmp.ToString()
        End Function

        ' >>>>>>>>>>>>>>>>>>>>>>

        Private Function ExpandAlias(node As TreeNode, name As String, stack As Stack, refs As References) As String
            ' Pushed before the lookup so that an undefined name still appears at the end of the
            ' error path.
            stack.Push(name)
            Dim text As String = Nothing
            SyncLock Aliases
                If Not Aliases.TryGetValue(name, text) Then
                    Throw New UndefinedAlias(node, name, stack.GetPath)
                End If
            End SyncLock
            ' refs holds only the aliases on the current expansion chain; e.g. A -> B -> A finds A
            ' in refs {A, B} and throws with path "A -> B -> A", while two sibling references to
            ' the same alias are allowed.
            If refs.Contains(name) Then
                Throw New CircularReference(node, name, stack.GetPath)
            End If
            If text IsNot Nothing Then
                Dim match As System.Text.RegularExpressions.Match = TextRex.Match(text)
                If match.Success Then
                    ' Push returns a new set, so the name is added for this branch only and
                    ' sibling references do not see it.
                    text = Expand(node, text, match, stack, refs.Push(name))
                End If
            End If
            stack.Pop()
            Return text
        End Function

        ' -------------------------------------------------------------------------

        Private NotInheritable Class References
            Inherits HashSet(Of String)

            Friend Sub New()
                MyBase.New(StringComparer.OrdinalIgnoreCase)
            End Sub

            ' >>>>>>>>>>>>>>>>>>>>>>

            Private Sub New(that As References)
                MyBase.New(that, StringComparer.OrdinalIgnoreCase)
            End Sub

            ' >>>>>>>>>>>>>>>>>>>>>>

            Friend Function Push(name As String) As References
                Dim tmp As New References(Me)
                tmp.Add(name)
                Return tmp
            End Function

        End Class

        ' -------------------------------------------------------------------------

        Private NotInheritable Class Stack
            Inherits Stack(Of String)

            Friend Sub New()
            End Sub

            ' >>>>>>>>>>>>>>>>>>>>>>

            Friend Function GetPath() As String
                ' Pops the failing name, then walks back from the most recent entry until that
                ' name recurs, so a cycle prints just its loop; e.g. pushes A, B, X with X
                ' undefined give "A -> B -> X".
                Dim last As String = Me.Pop
                Dim list As New List(Of String) From {last}
                For Each item In Me
                    list.Add(item)
                    If String.Equals(item, last, StringComparison.OrdinalIgnoreCase) Then Exit For
                Next
                list.Reverse()
                Return String.Join(" -> ", list)
            End Function

        End Class

        ' -------------------------------------------------------------------------

        Public NotInheritable Class CircularReference
            Inherits RuleException

            Friend Sub New(node As TreeNode, name As String, path As String)
                MyBase.New(node, "Circular alias reference.")
                AddTag(ALIAS_NAME, name)
                AddTag(ALIAS_PATH, path)
            End Sub

        End Class

        ' -------------------------------------------------------------------------

        Public NotInheritable Class UndefinedAlias
            Inherits RuleException

            Friend Sub New(node As TreeNode, name As String, path As String)
                MyBase.New(node, "Undefined alias reference.")
                AddTag(ALIAS_NAME, name)
                AddTag(ALIAS_PATH, path)
            End Sub

        End Class

        ' -------------------------------------------------------------------------

    End Class

End Namespace
