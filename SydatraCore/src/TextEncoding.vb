' Shares one UTF-8 encoding that writes no byte order mark and substitutes invalid bytes instead
' of throwing.
Imports System.Text

Public NotInheritable Class TextEncoding
    Public Shared ReadOnly Property UTF8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=False)

    Private Sub New() ' a static class
    End Sub
End Class
