Imports System.Text.RegularExpressions

Namespace Security

    ''' <summary>
    ''' An LDAP distinguished name, such as "CN=Jane,OU=Staff,DC=corp,DC=example", read as its
    ''' relative names (type=value), in order.
    ''' </summary>
    Public NotInheritable Class DN

        ' Commas not escaped by a backslash separate the relative names.
        Private Shared ReadOnly Separator As New Regex("(?<!\\),")

        Private ReadOnly _parts As String()

        Public Sub New(dn As String)
            _parts = Separator.Split(If(dn, String.Empty)).
                Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToArray()
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(",", _parts)
        End Function

        ''' <summary>
        ''' Gives only the relative names of the given types (such as "DC", the domain's name),
        ''' in their order.
        ''' </summary>
        Public Overloads Function ToString(ParamArray types As String()) As String
            Return String.Join(",", _parts.Where(Function(p) types.Any(Function(t) p.StartsWith(t & "=", StringComparison.OrdinalIgnoreCase))))
        End Function

    End Class

End Namespace
