' Reads and writes a JSON token as a string. The constructor builds one JTokenRef, and GetString
' and AssignTo select the token through it on each call. A missing or null token reads as Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Get data from a JSON file.
''' </summary>
Friend NotInheritable Class StringToken : Inherits StringTerm

    ''' <summary>
    ''' <c>{'json-string', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="StringToken"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-string", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New StringToken(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
    End Sub

    Private ReadOnly Ref As JTokenRef

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
        Dim token = Me.Ref.SelectToken(ctx)
        If token Is Nothing Then Return
        ' The source string is passed straight to Replace, so a Nothing string overwrites the
        ' token as well.
        token.Replace(that.GetString(ctx))
    End Sub

    Public Overrides Function GetString(ctx As Context) As String
        Dim token = Me.Ref.SelectToken(ctx)
        ' An absent token and a JSON null both give Nothing, never an empty string.
        If token Is Nothing OrElse token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then
            Return Nothing
        Else
            ' Non-null tokens are converted to text by CStr through the token's own conversion.
            Return CStr(token)
        End If
    End Function

End Class
End Namespace
