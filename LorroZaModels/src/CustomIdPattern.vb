' Validation attribute that accepts a null or empty value, or text whose first character is a
' letter, underscore, dash or period and whose later characters may also be digits; for example
' "_a1" passes and "1a" fails.
Imports System.ComponentModel.DataAnnotations
Imports System.Text.RegularExpressions

Public Class CustomIdPattern
    Inherits ValidationAttribute

    Public Sub New()
        Me.ErrorMessage = "{0} cannot start with a number and may contain only letter, number, period, dash and underscore characters."
    End Sub

    Public Overrides Function IsValid(value As Object) As Boolean
        Dim pattern As New Regex("^[A-Za-z_\-\.]{1}[A-Za-z0-9_\-\.]*$")
        Return String.IsNullOrEmpty(CStr(value)) OrElse pattern.IsMatch(CStr(value))
    End Function
End Class
