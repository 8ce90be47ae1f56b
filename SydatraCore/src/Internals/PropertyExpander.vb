' Replaces placeholder tokens in text with values from a case-insensitive property table, and
' expands placeholders found inside those values as well. The public Expand finds the first token
' and hands off to the private Expand. That method copies the literal text between tokens and
' passes each captured name to ExpandProperty, which calls back into Expand for the value. A Stack
' of names records the current nesting, used only to build error paths. A References set, copied
' for each branch, holds the names whose values are being expanded above the current one, so a
' name that reappears beneath itself counts as a cycle. When exceptions are enabled, undefined and
' circular names throw; otherwise the token text is kept as written.
Imports System.Text
Imports System.Text.RegularExpressions

#Region " <PropertyExpander> "

Namespace Internals

    ''' <summary>
    ''' Property expander.
    ''' </summary>
    Public NotInheritable Class PropertyExpander

#Region " Private "

        ''' <summary>
        ''' The private Expand reads the name from Groups(1), so any custom pattern must capture the
        ''' property name in its first group.
        ''' </summary>
        Private ReadOnly Parser As Regex
        Private ReadOnly Exceptions As Boolean
        Private ReadOnly Properties As Dictionary(Of String, String)

#End Region

#Region " constructors "

        Public Sub New()
            ' Matches a brace pair with no braces inside it, so "{ Home }" captures " Home ",
            ' which is trimmed to "Home". This constructor turns exceptions on.
            Me.New("\{([^\{\}]+)\}", True)
        End Sub

        ''' <summary>
        ''' The optional flag defaults to False here, unlike the parameterless constructor, so
        ''' undefined or circular names are kept verbatim.
        ''' </summary>
        Public Sub New(ByVal pattern As String, Optional ByVal exceptions As Boolean = False)
            Me.Parser = New Regex(pattern)
            Me.Exceptions = exceptions
            ' Ignoring case makes "home" and "HOME" the same key for Define, IsDefined and
            ' lookups.
            Me.Properties = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End Sub

#End Region

#Region " public methods "

        Public Function IsDefined(ByVal name As String) As Boolean
            Return Me.Properties.ContainsKey(name)
        End Function

        Public Sub Define(ByVal name As String, ByVal value As String)
            ' Overwrites any earlier value. Values are stored raw and expanded only when Expand
            ' runs, so a property may refer to one defined later.
            Me.Properties(name) = value
        End Sub

        Public Function Expand(ByVal text As String) As String
            ' Null or whitespace input, and text with no token, is returned unchanged.
            If Not String.IsNullOrWhiteSpace(text) Then
                Dim m As Match = Me.Parser.Match(text)
                If m.Success Then
                    ' A fresh stack and reference set are made for each call, so no state carries
                    ' over between calls.
                    text = Me.Expand(text, m, New Stack(), New References())
                End If
            End If
            Return text
        End Function

#End Region

#Region " private methods "

        Private Function Expand(ByVal text As String, ByVal match As Match, ByVal stack As Stack, ByVal refs As References) As String
            Dim index As Integer = 0
            Dim sb As New StringBuilder()
            Do
                ' index marks the end of the previous token. For "a{x}b" with x="1", the first
                ' match starts at 1, so "a" is appended, then index becomes 4.
                If match.Index <> index Then
                    sb.Append(text, index, match.Index - index)
                End If
                index = match.Index + match.Length
                Dim name As String = match.Groups(1).Value.Trim()
                Dim value As String = Me.ExpandProperty(name, stack, refs)
                If value IsNot Nothing Then
                    sb.Append(value)
                Else
                    ' An unresolved name keeps the whole original token, inner spaces included.
                    sb.Append(match.Value)
                End If
                match = match.NextMatch()
            Loop While match.Success
            ' Appends the tail after the last token, which is "b" in the "a{x}b" example, giving
            ' "a1b".
            If index < text.Length Then
                sb.Append(text, index, text.Length - index)
            End If
            Return sb.ToString()
        End Function

        Private Function ExpandProperty(ByVal name As String, ByVal stack As Stack, ByVal refs As References) As String
            ' The name is pushed before lookup so that an error path ends with the failing name.
            stack.Push(name)
            Dim value As String = Nothing
            If Me.Properties.TryGetValue(name, value) = False Then
                If Me.Exceptions Then
                    Throw New UndefinedProperty(name, stack.GetPath())
                Else
                    value = Nothing
                End If
            End If
            ' For a="{b}" and b="{a}", expanding a passes {a} down to b, so meeting a again raises
            ' a circular reference with path "a -> b -> a".
            If refs.Contains(name) Then
                If Me.Exceptions Then
                    Throw New CircularReference(name, stack.GetPath())
                Else
                    value = Nothing
                End If
            End If
            If value IsNot Nothing Then
                Dim m As Match = Me.Parser.Match(value)
                If m.Success Then
                    ' refs.Push returns a copy, so sibling tokens such as "{x}{x}" do not see each
                    ' other and are not counted as cycles.
                    value = Me.Expand(value, m, stack, refs.Push(name))
                End If
            End If
            ' The pop is skipped when an exception is thrown, which does no harm because the stack
            ' belongs to that single call.
            stack.Pop()
            Return value
        End Function

#End Region

#Region " types "

        ''' <summary>
        ''' Inside PropertyExpander this nested type hides System.Exception, so callers catch it by
        ''' Name and Path for either failure.
        ''' </summary>
        Public MustInherit Class Exception
            Inherits System.Exception
            Public ReadOnly Property Name As String
            Public ReadOnly Property Path As String
            Protected Sub New(ByVal name As String, ByVal path As String, ByVal msg As String)
                MyBase.New(msg)
                Me.Name = name
                Me.Path = path
            End Sub
        End Class

        Public NotInheritable Class UndefinedProperty
            Inherits Exception
            Friend Sub New(ByVal name As String, ByVal path As String)
                MyBase.New(name, path, "Undefined property reference.")
            End Sub
        End Class

        Public NotInheritable Class CircularReference
            Inherits Exception
            Friend Sub New(ByVal name As String, ByVal path As String)
                MyBase.New(name, path, "Circular property reference.")
            End Sub
        End Class

        Private NotInheritable Class Stack
            Inherits System.Collections.Generic.Stack(Of String)
            Friend Sub New()
            End Sub
            ''' <summary>
            ''' Pops the offending name, then walks from the top down until that name appears again.
            ''' A cycle's path therefore starts and ends with the repeated name. An undefined name
            ''' yields the whole chain from the outermost one, for example "a -&gt; c".
            ''' </summary>
            Friend Function GetPath() As String
                Dim last As String = MyBase.Pop()
                Dim list As New List(Of String)()
                list.Add(last)
                For Each current As String In Me
                    list.Add(current)
                    If StringComparer.OrdinalIgnoreCase.Equals(current, last) Then
                        Exit For
                    End If
                Next current
                list.Reverse()
                Return String.Join(" -> ", list)
            End Function
        End Class

        Private NotInheritable Class References
            Inherits HashSet(Of String)
            Friend Sub New()
                MyBase.New(StringComparer.OrdinalIgnoreCase)
            End Sub
            Private Sub New(ByVal that As References)
                MyBase.New(that, StringComparer.OrdinalIgnoreCase)
            End Sub
            Friend Function Push(ByVal name As String) As References
                ' Copies the set and adds the name, leaving the caller's set unchanged.
                Return New References(Me) From {name}
            End Function
        End Class

#End Region

    End Class

End Namespace

#End Region
