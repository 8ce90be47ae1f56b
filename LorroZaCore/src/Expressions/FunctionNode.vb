' Base for function-call nodes, keeping the function keyword and its parameter text and printing
' them back in call form.
Namespace Expressions


  Friend MustInherit Class FunctionNode
    Inherits ExpressionNode

    Protected ReadOnly Keyword As String
    Protected ReadOnly Parameter As String


    Friend Sub New(keyword As String, parameter As String)

      Me.Keyword = keyword
      Me.Parameter = parameter

    End Sub

    Public Overrides Function ToString() As String

      ' A Nothing parameter prints as empty parentheses, for example IsAdmin().
      Return $"{Keyword}({Parameter})"

    End Function

  End Class


End Namespace
