' String terms of the rule language: joining, formatting, searching, testing, slicing and
' transforming text, plus a GUID generator. Each class holds its TreeNode and reads options such
' as case-insensitivity or a regex pattern once in its constructor. On every call it asks its
' child terms for strings or integers through the shared Context. Most terms return Nothing as
' soon as a required child yields Nothing; IsEmpty and NotEmpty instead count Nothing as empty,
' and Concat drops it. Each nested Factory creates its term from a node under the names it
' registers.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class Concat
        Inherits StringTerm

        ''' <summary>
        ''' Composite format applied to each piece separately, with the piece as argument {0}; when
        ''' Nothing, pieces are appended as they are.
        ''' </summary>
        Private ReadOnly Format As String
        ''' <summary>
        ''' Makes the separator go through AppendLine, so a newline follows it, and a Nothing
        ''' separator still yields a bare line break between pieces.
        ''' </summary>
        Private ReadOnly Linefeeds As Boolean
        Private ReadOnly Separator As String

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Format = node.GetString("fmt", Nothing)
            Linefeeds = node.GetBoolean("lf", False)
            Separator = node.GetJoinSeparator(Nothing)
        End Sub

        ''' <summary>
        ''' Joins the non-Nothing child strings in order, with Separator only before pieces that
        ''' follow some text. With separator "," and fmt "[{0}]", the children "a", Nothing, "b"
        ''' give "[a],[b]". A leading empty string leaves the builder empty, so no separator goes
        ''' before the next piece. With no children, or only Nothing, the result is an empty string,
        ''' never Nothing.
        ''' </summary>
        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim sb As New StringBuilder()
            For Each e In Node.SubTerms
                Dim s = e.GetString(ctx)
                If s IsNot Nothing Then
                    If sb.Length > 0 Then
                        If Linefeeds Then
                            sb.AppendLine(Separator)
                        Else
                            sb.Append(Separator)
                        End If
                    End If
                    If Format IsNot Nothing Then
                        ' A malformed format string makes AppendFormat throw FormatException,
                        ' which is not caught here.
                        sb.AppendFormat(Format, s)
                    Else
                        sb.Append(s)
                    End If
                End If
            Next
            Return sb.ToString()
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(New String() {"concat", "join"}, 0, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Concat(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Contains
        Inherits BooleanTerm

        Private ReadOnly IgnoreCase As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IgnoreCase = node.IgnoreCase()
        End Sub

        ''' <summary>
        ''' Returns Nothing if either string is Nothing; otherwise True when the second occurs in
        ''' the first, and an empty second string always counts as found.
        ''' </summary>
        Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
            Dim s1 = Node.SubTerms(0).GetString(ctx)
            If s1 Is Nothing Then Return Nothing
            Dim s2 = Node.SubTerms(1).GetString(ctx)
            If s2 Is Nothing Then Return Nothing
            If IgnoreCase Then
                Return s1.IndexOf(s2, StringComparison.OrdinalIgnoreCase) >= 0
            Else
                ' String.Contains compares ordinally, like the case-insensitive branch above.
                Return s1.Contains(s2)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("contains", 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Contains(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class EndsWith
        Inherits BooleanTerm

        Private ReadOnly IgnoreCase As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IgnoreCase = node.IgnoreCase()
        End Sub

        Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
            Dim s1 = Node.SubTerms(0).GetString(ctx)
            If s1 Is Nothing Then Return Nothing
            Dim s2 = Node.SubTerms(1).GetString(ctx)
            If s2 Is Nothing Then Return Nothing
            If IgnoreCase Then
                Return s1.EndsWith(s2, StringComparison.OrdinalIgnoreCase)
            End If
            ' The one-argument overload compares using the current culture, whereas the
            ' case-insensitive branch above uses ordinal rules.
            Return s1.EndsWith(s2)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ends-with", 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New EndsWith(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Format
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Context) As String
            ' Formatting is delegated entirely to the Context with this node and its children; a
            ' Nothing result becomes an empty string, so this term never yields Nothing.
            Return If(ctx.Format(Node, Node.SubTerms), String.Empty)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory
            ''' <summary>
            ''' A single shared factory created when the type is initialised and exposed through
            ''' Instance, alongside the Friend constructor.
            ''' </summary>
            Private Shared _Instance As New Factory()

            Public Shared ReadOnly Property Instance() As Factory
                Get
                    Return _Instance
                End Get
            End Property

            Friend Sub New()
                MyBase.New("format", 0, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Format(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class IndexOf
        Inherits IntegerTerm

        Private ReadOnly IgnoreCase As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IgnoreCase = node.IgnoreCase()
        End Sub

        ''' <summary>
        ''' Gives the zero-based position of the first occurrence, -1 when absent and 0 for an empty
        ''' search string, or Nothing if either input is Nothing. Without IgnoreCase the
        ''' one-argument IndexOf compares using the current culture.
        ''' </summary>
        Public Overrides Function GetInteger(ByVal ctx As Context) As Integer?
            Dim s1 = Node.SubTerms(0).GetString(ctx)
            If s1 Is Nothing Then Return Nothing
            Dim s2 = Node.SubTerms(1).GetString(ctx)
            If s2 Is Nothing Then Return Nothing
            If IgnoreCase Then
                Return s1.IndexOf(s2, StringComparison.OrdinalIgnoreCase)
            Else
                Return s1.IndexOf(s2)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("index-of", 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New IndexOf(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class IsEmpty
        Inherits BooleanTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
            Dim s = Node.SubTerms(0).GetString(ctx)
            ' Never returns Nothing: a Nothing child counts as empty, as do "" and whitespace-only
            ' strings such as "  ".
            Return String.IsNullOrWhiteSpace(s)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-empty", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New IsEmpty(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class LastIndexOf
        Inherits IntegerTerm

        Private ReadOnly IgnoreCase As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IgnoreCase = node.IgnoreCase()
        End Sub

        ''' <summary>
        ''' Zero-based start of the last occurrence, -1 when absent; the case-sensitive branch uses
        ''' the current culture, the case-insensitive one ordinal rules.
        ''' </summary>
        Public Overrides Function GetInteger(ByVal ctx As Context) As Integer?
            Dim s1 = Node.SubTerms(0).GetString(ctx)
            If s1 Is Nothing Then Return Nothing
            Dim s2 = Node.SubTerms(1).GetString(ctx)
            If s2 Is Nothing Then Return Nothing
            If IgnoreCase Then
                Return s1.LastIndexOf(s2, StringComparison.OrdinalIgnoreCase)
            Else
                Return s1.LastIndexOf(s2)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("last-index-of", 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New LastIndexOf(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Length
        Inherits IntegerTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetInteger(ByVal ctx As Context) As Integer?
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            ' Counts UTF-16 code units, so a character outside the Basic Multilingual Plane adds
            ' 2.
            Return s.Length
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(New String() {"len", "length"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Length(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Match
        Inherits BooleanTerm

        ''' <summary>
        ''' Built once per node, so the pattern is parsed at construction, and an invalid pattern
        ''' fails there with the ArgumentException Regex raises rather than during evaluation.
        ''' </summary>
        Private ReadOnly RegEx As Regex

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Dim p = node.GetString("pattern")
            If node.IgnoreCase() Then
                RegEx = New Regex(p, RegexOptions.IgnoreCase)
            Else
                RegEx = New Regex(p)
            End If
        End Sub

        Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            ' IsMatch succeeds on a match anywhere in the string unless the pattern itself is
            ' anchored with ^ and $.
            Return RegEx.IsMatch(s)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("match", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Match(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class NewGUID
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Context) As String
            ' A fresh value on every evaluation, so two calls on the same term differ; the default
            ' GUID format gives 36 characters of hyphenated hex digits, upper-cased here.
            Return Guid.NewGuid().ToString().ToUpperInvariant()
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("new-guid", 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New NewGUID(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class NotEmpty
        Inherits BooleanTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
            Dim s = Node.SubTerms(0).GetString(ctx)
            ' Exact negation of IsEmpty: Nothing, "" and whitespace-only strings give False, and
            ' the result is never Nothing.
            Return Not String.IsNullOrWhiteSpace(s)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("not-empty", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New NotEmpty(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Remove
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ''' <summary>
        ''' remove(s, i) drops everything from index i on, and remove(s, i, c) drops c characters
        ''' starting at i: "abcdef", 2 gives "ab" and "abcdef", 2, 3 gives "abf". Indexes are not
        ''' clamped, so String.Remove throws ArgumentOutOfRangeException when they fall outside the
        ''' string.
        ''' </summary>
        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            Dim i = Node.SubTerms(1).GetInteger(ctx)
            If i Is Nothing Then Return Nothing
            ' The optional count is evaluated only when a third child exists; the factory allows
            ' two or three.
            If Node.SubTerms.Count < 3 Then
                Return s.Remove(i.Value)
            End If
            Dim c = Node.SubTerms(2).GetInteger(ctx)
            If c Is Nothing Then Return Nothing
            Return s.Remove(i.Value, c.Value)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("remove", 2, 3)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Remove(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Replace
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ''' <summary>
        ''' Applies the children after the first as (old, new) pairs in order, each replacement
        ''' working on the result of the previous one: replace("abc", "a", "b", "b", "c") turns
        ''' "abc" into "bbc" and then "ccc".
        ''' </summary>
        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            With Node.SubTerms.Skip(1).GetEnumerator()
                While .MoveNext()
                    Dim t As Term = .Current
                    ' Leaving here when no partner follows drops an unpaired final term without
                    ' ever evaluating it.
                    If Not .MoveNext() Then Exit While
                    Dim o As Term = .Current
                    Dim old = t.GetString(ctx)
                    If old Is Nothing Then
                        Throw New RuleException(t.Node, "Old text is required.")
                    ElseIf old.Length = 0 Then
                        ' String.Replace rejects an empty old value, so the case is reported here
                        ' against the child node that produced it.
                        Throw New RuleException(t.Node, "Old text cannot be an empty string.")
                    End If
                    Dim [new] = o.GetString(ctx)
                    If [new] Is Nothing Then
                        Throw New RuleException(o.Node, "New text is required.")
                    End If
                    ' String.Replace matches ordinally and replaces every non-overlapping
                    ' occurrence.
                    s = s.Replace(old, [new])
                End While
            End With
            Return s
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("replace", 3, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Replace(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Reverse
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            ' Reverses the UTF-16 code units one by one through LINQ, so "abc" gives "cba".
            Return New String(s.Reverse().ToArray())
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("reverse", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Reverse(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class StartsWith
        Inherits BooleanTerm

        Private ReadOnly IgnoreCase As Boolean

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IgnoreCase = node.IgnoreCase()
        End Sub

        Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
            Dim s1 = Node.SubTerms(0).GetString(ctx)
            If s1 Is Nothing Then Return Nothing
            Dim s2 = Node.SubTerms(1).GetString(ctx)
            If s2 Is Nothing Then Return Nothing
            If IgnoreCase Then
                Return s1.StartsWith(s2, StringComparison.OrdinalIgnoreCase)
            Else
                ' As in EndsWith, the case-sensitive one-argument overload uses the current
                ' culture, while the case-insensitive branch uses ordinal rules.
                Return s1.StartsWith(s2)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("starts-with", 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New StartsWith(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Substring
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ''' <summary>
        ''' Clamps instead of throwing, unlike Remove: a negative start becomes 0, a start past the
        ''' end gives "", and a length running past the end is cut to what remains. "hello", 3, 10
        ''' gives "lo"; "hello", -2, 3 gives "hel"; "hello", 9 gives "".
        ''' </summary>
        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            Dim i = Node.SubTerms(1).GetInteger(ctx)
            If i Is Nothing Then Return Nothing
            ' A start equal to the length is not caught here and falls through; String.Substring
            ' then returns "".
            If i.Value < 0 Then
                i = 0
            ElseIf i > s.Length Then
                Return String.Empty
            End If
            If Node.SubTerms.Count < 3 Then
                Return s.Substring(i.Value)
            End If
            Dim l = Node.SubTerms(2).GetInteger(ctx)
            If l Is Nothing Then Return Nothing
            ' A negative length becomes 0, which makes the result "".
            If l.Value < 0 Then
                l = 0
            ElseIf i.Value + l.Value > s.Length Then
                l = s.Length - i.Value
            End If
            Return s.Substring(i.Value, l.Value)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(New String() {"substr", "substring"}, 2, 3)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Substring(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class ToLower
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            ' The parameterless ToLower, like ToUpper below, applies the current culture's casing
            ' rules.
            Return s.ToLower()
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("to-lower", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New ToLower(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class ToUpper
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            Return s.ToUpper()
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("to-upper", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New ToUpper(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Trim
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim s = Node.SubTerms(0).GetString(ctx)
            If s Is Nothing Then Return Nothing
            ' Removes leading and trailing white space only; inner spaces stay, so "  a b  " gives
            ' "a b".
            Return s.Trim()
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("trim", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Trim(node)
            End Function
        End Class
    End Class
End Namespace
