' Splits expression text into string tokens and stores them in the list itself. Whitespace
' separates tokens, and text between a pair of '#' is dropped as a comment. A word followed
' directly by '(' becomes one token that runs through the next ')'. An unclosed comment or
' function raises SyntaxException once the scan ends.
Imports System.Collections.Generic
Imports System.Text
Imports Sydatra.Core.Extensions

Namespace Expressions

    Public NotInheritable Class ExpressionTokenizer
        Inherits List(Of String)

        Public Sub New(text As String)
            Tokenize(text)
        End Sub

        Private Sub Tokenize(text As String)

            Dim buf As New StringBuilder()

            Dim comment As Boolean = False
            Dim function_ As Boolean = False

            For i As Integer = 0 To text.Length - 1
                Dim ch As Char = text(i)
                If comment Then
                    'Inside comment. Only look for comment terminator.
                    If ch = "#"c Then comment = False
                ElseIf function_ Then
                    'Inside function. Append chars until terminator.
                    buf.Append(ch)
                    ' Every character inside a function is kept, spaces and '#' included, so
                    ' "max(a b)" becomes a single token.
                    If ch = ")"c Then
                        AddToken(buf)
                        function_ = False
                    End If
                Else
                    If Char.IsWhiteSpace(ch) Then
                        'Terminate current token
                        If buf.Length > 0 Then
                            AddToken(buf)
                        End If
                    ElseIf ch = "("c Then
                        'Function start
                        If buf.Length > 0 Then
                            ' A '(' joined to a preceding word starts a function token, as in
                            ' "sum(" with "sum" in the buffer. A '(' with an empty buffer becomes
                            ' a token "(" on its own.
                            buf.Append(ch)
                            function_ = True
                        Else
                            Add(ch.ToString())
                        End If
                    ElseIf ch = ")"c Then
                        If buf.Length > 0 Then
                            AddToken(buf)
                        End If
                        buf.Append(ch)
                    ElseIf ch = "#"c Then
                        'Comment start
                        If buf.Length > 0 Then
                            AddToken(buf)
                        End If
                        comment = True
                    Else
                        buf.Append(ch)
                    End If
                End If
            Next

            ' These checks run after the loop, so "a # b" throws even though "a" was already added
            ' as a token.
            If comment Then
                Throw New SyntaxException("Comments not closed.")
            End If

            If function_ Then
                Throw New SyntaxException("Function not closed.")
            End If

            ' Adds the final token, since the text can end without trailing whitespace.
            If buf.Length > 0 Then
                AddToken(buf)
            End If

        End Sub

        Private Sub AddToken(buf As StringBuilder)
            Add(buf.ToString())
            buf.Clear()
        End Sub

    End Class

End Namespace
