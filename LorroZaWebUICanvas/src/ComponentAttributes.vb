' Case-insensitive attribute dictionary for components: reads cast the stored value to the
' requested type with a fallback, and writes camel-case the key first.
Imports Sydatra.Client.Extensions

Public Class ComponentAttributes
    Inherits Dictionary(Of String, Object)
    Implements IComponentAttributes

    Public Sub New()
        ' Keys compare with the current culture, ignoring case.
        MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    End Sub

    Public Function GetValue(Of T)(key As String, Optional defaultValue As T = Nothing) As T Implements IComponentAttributes.GetValue
        Dim def As T = defaultValue
        If Me.ContainsKey(key) Then
            Try
                ' DirectCast needs the stored object to already be a T; a mismatch falls back to
                ' defaultValue rather than converting.
                def = DirectCast(Me(key), T)
            Catch ex As Exception
                def = defaultValue
            End Try
        End If
        Return def
    End Function

    Public Sub SetValue(key As String, value As Object) Implements IComponentAttributes.SetValue
        Me(Of_String.CamelCase(key)) = value
    End Sub
End Class
