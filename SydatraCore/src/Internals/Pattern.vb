' Pairs a regular expression with a message format so a name can be checked and, on failure,
' reported; two shared instances cover custom identifiers and SQL object names.
Option Strict On
Option Explicit On
Option Infer On
Imports System.Text.RegularExpressions

Namespace Internals

Public NotInheritable Class Pattern

    ''' <summary>
    ''' For example, "_a1" and ".x" pass, while "1abc" fails because the first character cannot be a
    ''' digit.
    ''' </summary>
    Public Shared ReadOnly Property CustomID As Pattern = New Pattern("^[A-Za-z_\-\.]{1}[A-Za-z0-9_\-\.]*$", My.Resources.PATTERN_CUSTOM_ID)
    Public Shared ReadOnly Property SQLObjectName As Pattern = New Pattern("^[A-Za-z_]{1}[A-Za-z0-9_]*$", My.Resources.PATTERN_SQL_NAME)

    Private ReadOnly Regex As Regex
    Private ReadOnly Message As String

    Public Sub New(pattern As String, msg As String)
        Regex = New Regex(pattern)
        Message = msg
    End Sub

    Public Function IsMatch(str As String) As Boolean
        Return Regex.IsMatch(str)
    End Function

    Public Function GetMessage(name As String) As String
        Return String.Format(Message, name)
    End Function

End Class

End Namespace
