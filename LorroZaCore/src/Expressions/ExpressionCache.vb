' Gives out compiled Expression objects through a private singleton cache. The singleton passes a
' one-hour TimeSpan to its CacheManager base. Each text maps to a key, and
' ExpressionEngine.Compile runs only when that key has no cached entry.
Imports Sydatra.Core.Internals

Namespace Expressions

    ''' <summary>
    ''' Caches results of statistic expressions.
    ''' </summary>
    Public NotInheritable Class ExpressionCache

        Public Sub New()
        End Sub

        Public Shared Function GetExpression(text As String) As Expression
            Return Cache.Instance.GetExpression(text)
        End Function

        Private NotInheritable Class Cache
            Inherits CacheManager

            Friend Shared ReadOnly Property Instance As Cache = New Cache()

            Private Sub New()
                MyBase.New(New TimeSpan(1, 0, 0))
            End Sub

            Friend Function GetExpression(text As String) As Expression
                ' On a miss the lambda compiles the text with False as the second argument, and
                ' the result is stored under the text's key.
                Return GetObject(Of Expression)(GetKey(text), Function() ExpressionEngine.Compile(text, False))
            End Function

            Private Function GetKey(text As String) As String
                Return MyBase.GetKey(Of ExpressionCache)(text)
            End Function

        End Class

    End Class

End Namespace
