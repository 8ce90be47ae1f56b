''' <summary>
''' Exception for malformed expressions that can carry the expression text that failed. Constructors
''' taking args build the message with String.Format. The copying constructor wraps another
''' SyntaxException as its inner exception and keeps that exception's message and Expression.
''' </summary>
Public Class SyntaxException
    Inherits Exception

    Public Sub New(cause As SyntaxException)
        MyBase.New(cause.Message, cause)
        Me.Expression = cause.Expression
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(expression As String, message As String)
        MyBase.New(message)
        Me.Expression = expression
    End Sub

    Public Sub New(message As String, args As Object())
        MyBase.New(String.Format(message, args))
    End Sub

    Public Sub New(expression As String, message As String, args As Object())
        MyBase.New(String.Format(message, args))
        Me.Expression = expression
    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

    Public Sub New(message As String, inner As Exception, args As Object())
        MyBase.New(String.Format(message, args), inner)
    End Sub

    Public Property Expression As String

End Class
