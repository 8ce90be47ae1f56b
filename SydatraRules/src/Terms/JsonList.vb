' Joins the scalar JSON tokens selected by an id and path into one string. The constructor reads
' the optional format, line-feed flag and separator once. GetString walks the tokens from
' SelectTokens, skips any whose type is not in ValidTypes, and writes separators only between the
' tokens it keeps.
Imports System.Text
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Project a JSON array into a  comma-separated (or delimited) list.
''' </summary>
Friend NotInheritable Class JsonList : Inherits StringTerm

    ''' <summary>
    ''' <c>{'json-list', [id] [path]?, fmt?, lf?, sep?, sub-type? }</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="JsonList"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-list", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New JsonList(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
        Me.Format = node.GetString("fmt", Nothing)
        Me.Linefeeds = node.GetBoolean("lf", False)
        Me.Separator = node.GetJoinSeparator(",")
    End Sub

    Private ReadOnly Ref As JTokenRef
    Private ReadOnly Format As String
    Private ReadOnly Linefeeds As Boolean
    Private ReadOnly Separator As String
    ''' <summary>
    ''' Only these scalar types are kept. Objects, arrays, nulls and every other type are skipped
    ''' without a trace.
    ''' </summary>
    Private Shared ReadOnly ValidTypes As New HashSet(Of Newtonsoft.Json.Linq.JTokenType) From {
        Newtonsoft.Json.Linq.JTokenType.Boolean,
        Newtonsoft.Json.Linq.JTokenType.Date,
        Newtonsoft.Json.Linq.JTokenType.Float,
        Newtonsoft.Json.Linq.JTokenType.Integer,
        Newtonsoft.Json.Linq.JTokenType.String
    }

    Public Overrides Function GetString(ctx As Context) As String
        Dim s As New StringBuilder
        Dim first As Boolean = True
        For Each token In SelectTokens(ctx)
            If ValidTypes.Contains(token.Type) Then
                ' The separator goes before each kept token except the first, so skipped tokens
                ' never leave doubled separators. For example, 1, null, 2 gives "1,2". With lf on,
                ' a line break follows each separator.
                If Not first Then
                    If Me.Linefeeds Then
                        s.AppendLine(Me.Separator)
                    Else
                        s.Append(Me.Separator)
                    End If
                End If
                first = False
                If Me.Format Is Nothing Then
                    s.Append(token)
                Else
                    ' Format is a composite format string with the token as argument 0; for
                    ' example, "[{0}]" turns 5 into "[5]".
                    s.AppendFormat(Me.Format, token)
                End If
            End If
        Next
        ' When no token is kept, the result is an empty string, not Nothing.
        Return s.ToString
    End Function

    Private Function SelectTokens(ByVal ctx As Context) As IEnumerable(Of Newtonsoft.Json.Linq.JToken)
        Dim root = Me.Ref.GetRoot(ctx)
        If root Is Nothing Then Return Linq.Enumerable.Empty(Of Newtonsoft.Json.Linq.JToken)()
        Dim path = Me.Ref.GetTokenPath(ctx)
        If String.IsNullOrWhiteSpace(path) Then Return Linq.Enumerable.Empty(Of Newtonsoft.Json.Linq.JToken)()
        Dim tokens = root.SelectTokens(path)
        ' A single selected array is replaced by its elements, so a path to an array lists its
        ' items.
        If tokens.Count = 1 AndAlso tokens.First.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
            Return tokens.First
        Else
            Return tokens
        End If
    End Function

End Class
End Namespace
