' Reads and writes a JSON token as a nullable Decimal. The Factory creates the term, and the
' constructor builds one JTokenRef. GetDecimal and AssignTo select the token through it on each
' call, so changes that other terms make to the document are picked up.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Get data from a JSON document.
''' </summary>
Friend NotInheritable Class DecimalToken : Inherits DecimalTerm

    ''' <summary>
    ''' <c>{'json-decimal', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="DecimalToken"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-decimal", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New DecimalToken(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
    End Sub

    Private ReadOnly Ref As JTokenRef

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
        Dim token = Me.Ref.SelectToken(ctx)
        ' Nothing is written when the reference finds no token; the document is left as it was.
        If token Is Nothing Then Return
        Dim value = that.GetDecimal(ctx)
        If value.HasValue Then
            token.Replace(value.Value)
        Else
            ' When the source Decimal is empty, the token is still replaced, so its old number
            ' does not survive.
            token.Replace(Nothing)
        End If
    End Sub

    Public Overrides Function GetDecimal(ctx As Context) As Decimal?
        Dim token = Me.Ref.SelectToken(ctx)
        ' A missing token and a JSON null both give Nothing, not zero.
        If token Is Nothing OrElse token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then
            Return Nothing
        Else
            Try
                Return CDec(token)
            Catch e As Exception
                ' Conversion errors are wrapped in a RuleException that names this node and the
                ' offending token.
                Throw New RuleException(Node, e, My.Resources.Resources.ERR_CONVERT_STRING_TO_DECIMAL, token)
            End Try
        End If
    End Function

End Class
End Namespace
