' Holds the five password minimum counts shared by the arbiter and feature.
Namespace Security
    Public Class PasswordPolicyUIO

        Property MinDigits As Integer
        Property MinLength As Integer
        Property MinLower As Integer
        Property MinSpecial As Integer
        Property MinUpper As Integer

    End Class

End Namespace
