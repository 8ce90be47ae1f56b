Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Determine the type of JSON token.
''' </summary>
Friend NotInheritable Class TokenType : Inherits StringTerm

    ''' <summary>
    ''' <c>{'json-type', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="TokenType"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-type", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New TokenType(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
    End Sub

    Private ReadOnly Ref As JTokenRef

    Public Overrides Function GetString(ctx As Context) As String
        Dim jtoken = Me.Ref.SelectToken(ctx)
        If jtoken Is Nothing Then Return Nothing
        ' The library's token type name in lower case, such as "string", "integer" or "null"; a
        ' missing token gives an empty result, which differs from a JSON null.
        Return jtoken.Type.ToString.ToLower
    End Function

End Class
End Namespace
