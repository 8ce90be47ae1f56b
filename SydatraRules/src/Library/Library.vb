' Supplies the built-in string and list functions that rule expressions can call: case-aware
' searching, URL, HTML and JavaScript encoding and decoding, regex matching and replacing,
' slicing, trimming, case changes and list checks. Each function is a term class with a nested
' Factory whose constructor registers the function name and sub-term bounds and whose Create
' builds the term from a parsed TreeNode. Constructors read per-node options such as ignore-case,
' regex patterns or list IDs once, and the Get*Value overrides evaluate sub-terms against the
' Rules.Context on every call. Most functions return Nothing as soon as any input evaluates to
' Nothing, so an unknown value travels up through the expression. IsEmpty, NotEmpty, Format and
' EncodeJS, and RegexReplace for its replacement, handle Nothing in their own ways instead.
Imports Sydatra.Rules.Internals
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Web


Namespace Library


    ''' <summary>
    ''' Boolean substring test over two string sub-terms: is the second found anywhere inside the
    ''' first?
    ''' </summary>
    Friend NotInheritable Class Contains
        Inherits BooleanTerm


        Private ReadOnly IgnoreCase As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' The ignore-case flag is read once from the node when the term is built, so every
            ' evaluation of this term uses the same comparison mode.
            Me.IgnoreCase = node.IgnoreCase()
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            Dim str1 As String = Me.Node.SubTerms(0).GetString(ctx)
            ' An unknown haystack gives an unknown result rather than False, so the rule can tell
            ' "not contained" apart from "no data".
            If (str1 Is Nothing) Then Return Nothing

            Dim str2 As String = Me.Node.SubTerms(1).GetString(ctx)
            If (str2 Is Nothing) Then Return Nothing

            If (Me.IgnoreCase) Then
                ' String.Contains(String) has no comparison parameter on every framework, so an
                ' ordinal ignore-case IndexOf is used instead; an empty second string matches at
                ' index 0 and gives True.
                Return (str1.IndexOf(str2, StringComparison.OrdinalIgnoreCase) >= 0)
            Else
                ' Plain String.Contains is an ordinal, case-sensitive comparison.
                Return str1.Contains(str2)
            End If
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                ' Registers the name "contains"; the bounds 2 and 2 match the two sub-terms that
                ' GetBooleanValue reads by index.
                MyBase.New("contains", 2, 2)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Contains(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class DecodeURL
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            If (value Is Nothing) Then Return Nothing

            ' WebUtility.UrlDecode turns %XX escapes into characters and "+" into a space, so
            ' "a+b%21" becomes "a b!".
            Return WebUtility.UrlDecode(value)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("decode-url", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecodeURL(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Turns a JavaScript or JSON string literal back into plain text, using Json.NET to parse it.
    ''' </summary>
    Friend NotInheritable Class DecodeJS
        Inherits StringTerm


        Private ReadOnly Null As Boolean
        Private ReadOnly Quotes As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' When the "null" option is on (the default), a literal null in the input gives
            ' Nothing instead of being parsed, which mirrors EncodeJS writing "null" for Nothing.
            Me.Null = node.GetBoolean("null", True)
            Me.Quotes = node.GetBoolean("quotes", True)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            If (value Is Nothing) Then Return Nothing

            If Me.Null AndAlso String.Equals(value, "null", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            ' With quotes off, the input is the escaped body alone, so quotes are added to make it
            ' a full JSON string literal; for example a\nb becomes "a\nb" and then parses to "a",
            ' a newline and "b".
            If (Not Me.Quotes) Then value = """" & value & """"

            ' JToken.Parse throws if the text is not valid JSON, and that exception reaches the
            ' caller; CStr then converts the parsed token to a string.
            Return CStr(JToken.Parse(value))
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("decode-js", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecodeJS(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class DecodeHTML
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            Return WebUtility.HtmlDecode(str)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("decode-html", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecodeHTML(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class EncodeURL
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            If (value Is Nothing) Then Return Nothing

            ' WebUtility.UrlEncode writes spaces as "+" and other reserved characters as %XX, the
            ' form that DecodeURL reverses.
            Return WebUtility.UrlEncode(value)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("encode-url", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New EncodeURL(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Escapes text so it can be placed inside JavaScript or JSON, with or without the surrounding
    ''' double quotes.
    ''' </summary>
    Friend NotInheritable Class EncodeJS
        Inherits StringTerm


        Private ReadOnly Null As Boolean
        Private ReadOnly Quotes As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Null = node.GetBoolean("null", True)
            Me.Quotes = node.GetBoolean("quotes", True)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            If (value Is Nothing) Then
                ' An unknown input becomes the JavaScript literal null when the "null" option is
                ' on (the default), so the output can still be dropped straight into script; with
                ' the option off, Nothing passes through.
                Return If(Me.Null, "null", Nothing)
            End If

            If Me.Quotes Then
                ' JsonConvert.ToString returns a complete quoted and escaped literal, so He said
                ' "hi" becomes "He said \"hi\"", quotes included.
                value = JsonConvert.ToString(value)
            Else
                ' The False argument tells JavaScriptStringEncode to leave off the surrounding
                ' quotes; this produces the body form that DecodeJS reads when its own "quotes"
                ' option is off.
                value = HttpUtility.JavaScriptStringEncode(value, False)
            End If

            Return value
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("encode-js", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New EncodeJS(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class EncodeHTML
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            If (value Is Nothing) Then Return Nothing

            ' WebUtility.HtmlEncode escapes characters such as <, >, & and quotes into entities,
            ' the reverse of DecodeHTML.
            Return WebUtility.HtmlEncode(value)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("encode-html", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New EncodeHTML(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Boolean suffix test: does the first string sub-term end with the second?
    ''' </summary>
    Friend NotInheritable Class EndsWith
        Inherits BooleanTerm


        Private ReadOnly IgnoreCase As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IgnoreCase = node.IgnoreCase()
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            Dim str1 As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str1 Is Nothing) Then Return Nothing

            Dim str2 As String = Me.Node.SubTerms(1).GetString(ctx)
            If (str2 Is Nothing) Then Return Nothing

            If (Me.IgnoreCase) Then
                Return str1.EndsWith(str2, StringComparison.OrdinalIgnoreCase)
            Else
                ' The EndsWith(String) overload without a comparison argument compares by the
                ' current culture, so only the ignore-case branch is ordinal.
                Return str1.EndsWith(str2)
            End If
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("ends-with", 2, 2)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New EndsWith(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class Format
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            ' The whole node and its sub-terms are passed to the context's Format, and a Nothing
            ' result becomes an empty string, so this term never yields Nothing.
            Return If(ctx.Format(Me.Node, Me.Node.SubTerms), [String].Empty)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            ''' <summary>
            ''' A shared instance is created when the class is first used and exposed through
            ''' Instance; other code can use it without building its own factory.
            ''' </summary>
            Private Shared _Instance As New Factory()


            Public Shared ReadOnly Property Instance As Factory
                Get
                    Return _Instance
                End Get
            End Property


            Friend Sub New()
                ' Any number of sub-terms, including none, is accepted, since all of them are
                ' handed to the context's Format.
                MyBase.New("format", 0, Integer.MaxValue)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Format(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class IndexOf
        Inherits IntegerTerm


        Private ReadOnly IgnoreCase As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IgnoreCase = node.IgnoreCase()
        End Sub


        ''' <summary>
        ''' Returns the zero-based position of the first match, or -1 when the second string is
        ''' absent; an unknown input gives Nothing.
        ''' </summary>
        Protected Overrides Function GetIntegerValue(ctx As Rules.Context) As Integer?
            Dim str1 As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str1 Is Nothing) Then Return Nothing

            Dim str2 As String = Me.Node.SubTerms(1).GetString(ctx)
            If (str2 Is Nothing) Then Return Nothing

            If (Me.IgnoreCase) Then
                Return str1.IndexOf(str2, StringComparison.OrdinalIgnoreCase)
            Else
                ' IndexOf(String) without a comparison argument uses the current culture, unlike
                ' the ordinal ignore-case branch above.
                Return str1.IndexOf(str2)
            End If
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("index-of", 2, 2)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New IndexOf(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' True when the string sub-term is Nothing, empty or only whitespace.
    ''' </summary>
    Friend NotInheritable Class IsEmpty
        Inherits BooleanTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            ' There is no early return for Nothing here, because IsNullOrWhiteSpace treats Nothing
            ' as empty; the term therefore always gives True or False and never an unknown value.
            Return String.IsNullOrWhiteSpace(value)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("is-empty", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsEmpty(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class LastIndexOf
        Inherits IntegerTerm


        Private ReadOnly IgnoreCase As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IgnoreCase = node.IgnoreCase()
        End Sub


        ''' <summary>
        ''' Same shape as IndexOf but searches from the end, so for "abcabc" and "bc" it returns 4
        ''' rather than 1; -1 means no match.
        ''' </summary>
        Protected Overrides Function GetIntegerValue(ctx As Rules.Context) As Integer?
            Dim str1 As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str1 Is Nothing) Then Return Nothing

            Dim str2 As String = Me.Node.SubTerms(1).GetString(ctx)
            If (str2 Is Nothing) Then Return Nothing

            If (Me.IgnoreCase) Then
                Return str1.LastIndexOf(str2, StringComparison.OrdinalIgnoreCase)
            Else
                Return str1.LastIndexOf(str2)
            End If
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("last-index-of", 2, 2)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New LastIndexOf(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class Length
        Inherits IntegerTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetIntegerValue(ctx As Rules.Context) As Integer?
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            ' Length counts UTF-16 code units, so a character outside the Basic Multilingual Plane
            ' counts as 2.
            Return str.Length
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                ' The array lists "length" as a second name that selects the same factory as
                ' "len".
                MyBase.New("len", {"length"}, 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Length(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Boolean regex test of one string sub-term against a pattern fixed on the node.
    ''' </summary>
    Friend NotInheritable Class RegexMatch
        Inherits BooleanTerm


        Private ReadOnly RegEx As Regex


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' The pattern comes from a node attribute rather than from a sub-term, so it is fixed
            ' when the term is built and can be compiled only once.
            Dim pattern As String = node.GetString("pattern")

            Dim options As RegexOptions = RegexOptions.None
            If (node.IgnoreCase()) Then options = options Or RegexOptions.IgnoreCase
            If (node.GetBoolean("multi-line", False)) Then options = options Or RegexOptions.Multiline
            If (node.GetBoolean("single-line", False)) Then options = options Or RegexOptions.Singleline

            ' Building the Regex here means a bad pattern fails when the rule is loaded, wrapped
            ' in a RuleException that points at this node, rather than failing later during
            ' evaluation.
            Try
                Me.RegEx = New Regex(pattern, options)
            Catch e As Exception
                Throw New RuleException(node, e, "Invalid pattern: {0}", pattern)
            End Try
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            ' IsMatch is not anchored, so a match anywhere in the string counts; the pattern needs
            ' ^ and $ to test the whole value.
            Return Me.RegEx.IsMatch(str)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("regex-match", {"match"}, 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New RegexMatch(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class NewGUID
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            ' Each evaluation makes a fresh random GUID in the hyphenated 36-character form,
            ' upper-cased, such as "3F2504E0-4F89-11D3-9A0C-0305E82C3301".
            Return Guid.NewGuid().ToString().ToUpperInvariant()
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("new-guid", 0, 0)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New NewGUID(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class NotEmpty
        Inherits BooleanTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            ' The exact negation of IsEmpty: Nothing, empty or whitespace-only input gives False,
            ' and the result is never unknown.
            Return String.IsNullOrWhiteSpace(value) = False
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("not-empty", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New NotEmpty(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class Remove
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        ''' <summary>
        ''' Deletes characters starting at a zero-based offset: "abcdef" with offset 2 gives "ab",
        ''' and with count 3 it gives "abf".
        ''' </summary>
        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            Dim offset As Integer? = Me.Node.SubTerms(1).GetInteger(ctx)
            If (offset Is Nothing) Then Return Nothing

            ' With only two sub-terms, everything from the offset to the end is removed; the third
            ' sub-term is optional, as the factory bounds 2 and 3 allow.
            If (Me.Node.SubTerms.Count < 3) Then Return str.Remove(offset.Value)

            Dim count As Integer? = Me.Node.SubTerms(2).GetInteger(ctx)
            If (count Is Nothing) Then Return Nothing

            ' Offsets and counts are not clamped here, so values outside the string make
            ' String.Remove throw ArgumentOutOfRangeException, unlike Substring, which clamps its
            ' values.
            Return str.Remove(offset.Value, count.Value)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("remove", 2, 3)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Remove(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Regex replacement whose pattern and options come from node attributes, with the input text
    ''' and the replacement text as sub-terms.
    ''' </summary>
    Friend NotInheritable Class RegexReplace
        Inherits StringTerm


        Private ReadOnly RegEx As Regex


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Dim pattern As String = node.GetString("pattern")

            Dim options As RegexOptions = RegexOptions.None
            If (node.IgnoreCase()) Then options = options Or RegexOptions.IgnoreCase
            If (node.GetBoolean("multi-line", False)) Then options = options Or RegexOptions.Multiline
            If (node.GetBoolean("single-line", False)) Then options = options Or RegexOptions.Singleline

            Try
                Me.RegEx = New Regex(pattern, options)
            Catch e As Exception
                Throw New RuleException(node, e, "Invalid pattern: {0}", pattern)
            End Try
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            Dim replacement As String = Me.Node.SubTerms(1).GetString(ctx)
            ' A Nothing replacement leaves the input unchanged rather than making the whole result
            ' unknown.
            If (replacement Is Nothing) Then Return str

            ' Every match is replaced, and the replacement may use substitutions such as $1; for
            ' example the pattern (\d+) with "[$1]" turns "a12b" into "a[12]b".
            Return Me.RegEx.Replace(str, replacement)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("regex-replace", 2, 2)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New RegexReplace(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Literal text replacement driven by old and new sub-term pairs that follow the input string.
    ''' </summary>
    Friend NotInheritable Class Replace
        Inherits StringTerm


        Private ReadOnly IgnoreCase As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IgnoreCase = node.IgnoreCase()
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim s As String = Me.Node.SubTerms(0).GetString(ctx)
            If (s Is Nothing) Then Return Nothing

            ' Sub-terms after the first are walked as old/new pairs in order, and each pair works
            ' on the result of the pairs before it: "abc" with pairs ("a","b") and ("b","c") gives
            ' "bbc" and then "ccc".
            Dim terms As IEnumerator(Of Term) = Me.Node.SubTerms.Skip(1).GetEnumerator()

            Do While (terms.MoveNext())
                Dim oldtext As Term = terms.Current
                ' If an old text has no partner, the odd last term is ignored and the loop stops.
                If (terms.MoveNext() = False) Then Exit Do

                Dim newtext As Term = terms.Current

                Dim oldvalue As String = oldtext.GetString(ctx)
                If (oldvalue Is Nothing) Then Throw New RuleException(oldtext.Node, "Old text is required.")
                ' An empty old text is skipped, because String.Replace throws when its old value
                ' is empty.
                If (oldvalue.Length = 0) Then Continue Do

                Dim newvalue As String = newtext.GetString(ctx)
                ' The new text may be empty, which deletes each match, but Nothing is rejected
                ' with a RuleException that points at that sub-term.
                If (newvalue Is Nothing) Then Throw New RuleException(newtext.Node, "New text is required.")

                If (Me.IgnoreCase) Then
                    s = ReplaceString(s, oldvalue, newvalue, StringComparison.OrdinalIgnoreCase)
                Else
                    ' String.Replace with no comparison argument is ordinal and case-sensitive.
                    s = s.Replace(oldvalue, newvalue)
                End If
            Loop

            Return s
        End Function


        ''' <summary>
        ''' Case-insensitive replacement built by hand, since String.Replace has no comparison
        ''' overload on every framework; text between matches is copied unchanged.
        ''' </summary>
        Private Function ReplaceString(str As String, oldValue As String, newValue As String, comparison As StringComparison) As String
            If (str Is Nothing) Then Throw New ArgumentNullException("str")
            If (str.Length = 0) Then Return str
            If (oldValue Is Nothing) Then Throw New ArgumentNullException("oldValue")
            If (oldValue.Length = 0) Then Return str

            ' Checked once, so an empty or Nothing new value turns each match into a deletion.
            Dim hasNewValue As Boolean = Not String.IsNullOrEmpty(newValue)

            Dim startIndex As Integer = 0
            Dim result As New Text.StringBuilder(str.Length)

            Do
                ' Each search starts just past the previous match, so replaced text is never
                ' searched again and a new value that contains the old value cannot loop forever.
                Dim index As Integer = str.IndexOf(oldValue, startIndex, comparison)
                If (index < 0) Then
                    ' Once no more matches are found, the rest of the string after the last match
                    ' is appended and the result is returned.
                    result.Append(str, startIndex, str.Length - startIndex)
                    Return result.ToString()
                End If

                Dim count As Integer = index - startIndex
                If (count > 0) Then result.Append(str, startIndex, count)
                If (hasNewValue) Then result.Append(newValue)

                ' Worked example: "aXbx" with "x" and "-" finds index 1 and appends "a-", moves
                ' startIndex to 2, finds index 3 and appends "b-", and then startIndex reaches 4,
                ' which equals the length and ends the loop with "a-b-".
                startIndex = index + oldValue.Length
            Loop While (startIndex <> str.Length)

            ' Reached when the last match ends exactly at the end of the string, so no tail is
            ' left to copy.
            Return result.ToString()
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("replace", 3, Integer.MaxValue)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Replace(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class Reverse
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            ' The LINQ Reverse works on individual Char values, so surrogate pairs and combining
            ' sequences also come out in reversed code-unit order.
            Return New String(str.Reverse().ToArray())
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("reverse", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Reverse(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class StartsWith
        Inherits BooleanTerm


        Private ReadOnly IgnoreCase As Boolean


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.IgnoreCase = node.IgnoreCase()
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            Dim str1 As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str1 Is Nothing) Then Return Nothing

            Dim str2 As String = Me.Node.SubTerms(1).GetString(ctx)
            If (str2 Is Nothing) Then Return Nothing

            If (Me.IgnoreCase) Then
                Return str1.StartsWith(str2, StringComparison.OrdinalIgnoreCase)
            Else
                ' StartsWith(String) without a comparison argument compares by the current
                ' culture, while the ignore-case branch is ordinal.
                Return str1.StartsWith(str2)
            End If
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("starts-with", 2, 2)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New StartsWith(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class Substring
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        ''' <summary>
        ''' Substring that clamps its arguments instead of throwing: "hello" with offset 3 and count
        ''' 10 clamps the count to 2 and gives "lo".
        ''' </summary>
        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            Dim offset As Integer? = Me.Node.SubTerms(1).GetInteger(ctx)
            If (offset Is Nothing) Then Return Nothing

            ' A negative offset is moved to 0, so -2 starts at the beginning of the string.
            If (offset.Value < 0) Then
                offset = 0
            ElseIf (offset.Value > str.Length) Then
                ' An offset past the end returns an empty string right away, before the optional
                ' count sub-term is evaluated.
                Return [String].Empty
            End If

            ' With no count sub-term, the result runs from the offset to the end; an offset equal
            ' to the length gives an empty string.
            If (Me.Node.SubTerms.Count < 3) Then Return str.Substring(offset.Value)

            Dim count As Integer? = Me.Node.SubTerms(2).GetInteger(ctx)
            If (count Is Nothing) Then Return Nothing

            ' A negative count gives an empty result, and a count beyond the rest of the string is
            ' cut back to what remains after the offset.
            If (count.Value < 0) Then
                count = 0
            ElseIf (count.Value > str.Length - offset.Value) Then
                count = str.Length - offset.Value
            End If

            Return str.Substring(offset.Value, count.Value)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("substr", {"substring"}, 2, 3)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Substring(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class ToLower
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            If (value Is Nothing) Then Return Nothing

            ' ToLower without an argument uses the current culture, so results for some letters
            ' depend on the thread culture.
            Return value.ToLower()
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("to-lower", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New ToLower(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class ToUpper
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim value As String = Me.Node.SubTerms(0).GetString(ctx)
            If (value Is Nothing) Then Return Nothing

            ' ToUpper without an argument uses the current culture, just as ToLower above does.
            Return value.ToUpper()
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("to-upper", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New ToUpper(node)
            End Function
        End Class
    End Class


    Friend NotInheritable Class Trim
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub


        Protected Overrides Function GetStringValue(ctx As Rules.Context) As String
            Dim str As String = Me.Node.SubTerms(0).GetString(ctx)
            If (str Is Nothing) Then Return Nothing

            ' Trim with no arguments removes leading and trailing white-space characters, and an
            ' all-whitespace string becomes empty.
            Return str.Trim()
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("trim", 1, 1)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New Trim(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Reports whether a list with the node's ID is defined in the context; it takes no sub-terms.
    ''' </summary>
    Friend NotInheritable Class IsList
        Inherits BooleanTerm


        Private ReadOnly ID As String


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' The ID is read from the node once, when the term is built.
            Me.ID = node.GetID()
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            ' The node is passed along with the ID so that the list registry can report against
            ' this node.
            Return ctx.Lists.IsDefined(Me.Node, Me.ID)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("is-list", 0, 0)
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsList(node)
            End Function
        End Class
    End Class


    ''' <summary>
    ''' True when the selected list has no items; the list is chosen either by a fixed ID or by an
    ''' "id" term evaluated at run time.
    ''' </summary>
    Friend NotInheritable Class ListEmpty
        Inherits BooleanTerm


        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term


        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' When an "id" term is present, ID stays Nothing and GetList is given the term;
            ' otherwise the fixed ID from the node is used.
            Me.IDTerm = node.GetTerm("id", False)

            If (Me.IDTerm Is Nothing) Then
                Me.ID = node.GetID()
            End If
        End Sub


        Protected Overrides Function GetBooleanValue(ctx As Rules.Context) As Boolean?
            ' GetList receives both the fixed ID and the ID term, only one of which is set, and
            ' the result is read for its Count.
            Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
            Return (list.Count = 0)
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("list-empty", 0, 1)

                ' Registers "id" as a string-valued named term, which the constructor looks up
                ' with GetTerm("id", False).
                Me.RegisterStringTerm("id")
                Me.OnlyLocalTerms = True
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New ListEmpty(node)
            End Function
        End Class
    End Class

End Namespace
