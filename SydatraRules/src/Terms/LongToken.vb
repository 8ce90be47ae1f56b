' Reads and writes a JSON token as a nullable Long. The Factory creates the term, and the
' constructor prepares one JTokenRef. GetLong and AssignTo resolve the token through it afresh on
' each call, against the Context passed in.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Get data from a JSON document.
''' </summary>
Friend NotInheritable Class LongToken : Inherits LongTerm

    ''' <summary>
    ''' <c>{'json-long', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="LongToken"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-long", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New LongToken(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
    End Sub

    Private ReadOnly Ref As JTokenRef

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
        Dim token = Me.Ref.SelectToken(ctx)
        ' If the reference finds no token, the assignment is skipped and nothing is added to the
        ' document.
        If token Is Nothing Then Return
        Dim value = that.GetLong(ctx)
        If value.HasValue Then
            token.Replace(value.Value)
        Else
            ' An empty source Long still replaces the token, so the previous value is dropped.
            token.Replace(Nothing)
        End If
    End Sub

    Public Overrides Function GetLong(ctx As Context) As Long?
        Dim token = Me.Ref.SelectToken(ctx)
        ' Both an absent token and a JSON null give Nothing, not zero.
        If token Is Nothing OrElse token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then
            Return Nothing
        Else
            Try
                Return CLng(token)
            Catch e As Exception
                ' Conversion failures become a RuleException that carries the node, the inner
                ' exception and the token.
                Throw New RuleException(Node, e, My.Resources.Resources.ERR_CONVERT_STRING_TO_INT64, token)
            End Try
        End If
    End Function

End Class
End Namespace
