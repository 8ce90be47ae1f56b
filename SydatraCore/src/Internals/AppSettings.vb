Imports System.Configuration

Namespace Internals
''' <summary>
''' Helper class to access data from the application config. Reads values in the
''' AppSettings element without exceptions.
''' </summary>
Public NotInheritable Class AppSettings
    ''' <summary>
    ''' The private constructor blocks instantiation because all members are Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gets the value of the specified key from the AppSettings element in the application configuration,
    ''' if the value is a boolean otherwise returns the default value.
    ''' </summary>
    ''' <param name="name">The key for which to get the value.</param>
    ''' <param name="def">The default value.</param>
    Public Shared Function GetBoolean(name As String, def As Boolean) As Boolean
        Dim value As String = ConfigurationManager.AppSettings(name)
        Dim b As Boolean = False

        ' A missing key yields Nothing, which TryParse rejects, so def is returned; only "True" or
        ' "False" in any case is accepted, not "1" or "yes".
        If Not Boolean.TryParse(value, b) Then
            Return def
        End If

        Return b
    End Function

    ''' <summary>
    ''' Gets the value of the specified key from the AppSettings element in the application configuration,
    ''' if the value is an integer otherwise returns the default value.
    ''' </summary>
    ''' <param name="name">The key for which to get the value.</param>
    ''' <param name="def">The default value.</param>
    Public Shared Function GetInteger(name As String, def As Integer) As Integer
        Dim value As String = ConfigurationManager.AppSettings(name)
        Dim n As Integer = 0

        ' Missing, non-numeric or out-of-range text such as "3000000000" returns def; parsing
        ' follows the current culture.
        If Not Integer.TryParse(value, n) Then
            Return def
        End If

        Return n
    End Function

    ''' <summary>
    ''' Gets the value of the specified key from the AppSettings element in the application configuration,
    ''' if the value is specified, or the default value.
    ''' </summary>
    ''' <param name="name">The key for which to get the value.</param>
    ''' <param name="def">The default value.</param>
    Public Shared Function GetString(name As String, def As String) As String
        Dim value As String = ConfigurationManager.AppSettings(name)

        ' Whitespace-only values count as unset; a non-blank value is returned untrimmed.
        If String.IsNullOrWhiteSpace(value) Then
            Return def
        Else
            Return value
        End If
    End Function
End Class
End Namespace
