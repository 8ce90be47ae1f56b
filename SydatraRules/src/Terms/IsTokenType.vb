Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Determines whether the specified token is of the specified type.
''' </summary>
Friend NotInheritable Class IsTokenType : Inherits BooleanTerm

    ''' <summary>
    ''' <c>{'is-json-type', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="IsTokenType"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("is-json-type", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New IsTokenType(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
        ' Passing Nothing as the default means JTokenType.None, value zero, when no type is given.
        Me.TokenType = node.GetEnum(Of Newtonsoft.Json.Linq.JTokenType)("type", Nothing)
    End Sub

    Private ReadOnly Ref As JTokenRef
    Private ReadOnly TokenType As Newtonsoft.Json.Linq.JTokenType

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
        Dim token = Me.Ref.SelectToken(ctx)
        ' A missing token gives False, not an empty result, so a missing path never matches any
        ' type.
        If token Is Nothing Then Return False
        Return token.Type = Me.TokenType
    End Function

End Class
End Namespace
