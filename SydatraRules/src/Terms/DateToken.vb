' Reads and writes a JSON token as a nullable Date. The Factory creates the term, and the
' constructor builds one JTokenRef. GetDate and AssignTo select the token through that reference
' on every call, so they always see the current state of the document in the Context.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Get data from a JSON file.
''' </summary>
Friend NotInheritable Class DateToken : Inherits DateTerm

    ''' <summary>
    ''' <c>{'json-date', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="DateToken"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-date", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New DateToken(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
    End Sub

    Private ReadOnly Ref As JTokenRef

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
        Dim token = Me.Ref.SelectToken(ctx)
        ' An unresolved reference makes the assignment a silent no-op.
        If token Is Nothing Then Return
        Dim value = that.GetDate(ctx)
        If value.HasValue Then
            token.Replace(value.Value)
        Else
            ' An empty source date overwrites the token instead of leaving its previous value.
            token.Replace(Nothing)
        End If
    End Sub

    Public Overrides Function GetDate(ctx As Context) As Date?
        Dim token = Me.Ref.SelectToken(ctx)
        ' An absent token and a JSON null are treated alike and give Nothing.
        If token Is Nothing OrElse token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then
            Return Nothing
        Else
            Try
                Return CType(token, Date)
            Catch e As Exception
                ' A token that cannot be read as a Date becomes a RuleException tied to this node
                ' and the token.
                Throw New RuleException(Node, e, My.Resources.Resources.ERR_CONVERT_STRING_TO_DATE, token)
            End Try
        End If
    End Function

End Class
End Namespace
