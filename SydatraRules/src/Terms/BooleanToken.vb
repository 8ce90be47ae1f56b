' Reads and writes a JSON token as a nullable Boolean for the rules engine. The nested Factory
' builds the term from a tree node, and the constructor resolves a JTokenRef once. Each GetBoolean
' or AssignTo call then selects the token again through that reference against the Context it is
' given.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Get a boolean from a JSON document.
''' </summary>
Friend NotInheritable Class BooleanToken : Inherits BooleanTerm

    ''' <summary>
    ''' <c>{'json-bool', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="BooleanToken"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-bool", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New BooleanToken(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
    End Sub

    Private ReadOnly Ref As JTokenRef

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
        Dim token = Me.Ref.SelectToken(ctx)
        ' If the reference resolves to no token, the assignment does nothing and no token is
        ' created.
        If token Is Nothing Then Return
        Dim value = that.GetBoolean(ctx)
        If value.HasValue Then
            token.Replace(value.Value)
        Else
            ' An empty source value still replaces the token, so the old JSON value is never kept.
            token.Replace(Nothing)
        End If
    End Sub

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
        Dim token = Me.Ref.SelectToken(ctx)
        ' A missing token and an explicit JSON null both give Nothing instead of an error.
        If token Is Nothing OrElse token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then
            Return Nothing
        Else
            Try
                Return CBool(token)
            Catch e As Exception
                ' Any failure in the conversion is rethrown as a RuleException that carries this
                ' node, the inner exception and the token.
                Throw New RuleException(Node, e, My.Resources.Resources.ERR_CONVERT_STRING_TO_BOOL, token)
            End Try
        End If
    End Function

End Class
End Namespace
