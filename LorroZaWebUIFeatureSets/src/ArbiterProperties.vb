''' <summary>
''' A string-keyed bag with typed readers: GetValue returns the default of T for a missing key or a
''' Nothing entry, while the Guid readers parse the entry's text.
''' </summary>
Public Class ArbiterProperties : Inherits Dictionary(Of String, Object)
    Public Sub New()
        ' Keys compare ignoring case under the current culture, so "Id" and "ID" refer to the same
        ' entry.
        MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    End Sub

    Public Function GetValue(Of T)(key As String) As T
        Dim value As T = Nothing

        If ContainsKey(key) AndAlso Me(key) IsNot Nothing Then
            value = DirectCast(Me(key), T)
        End If

        Return value
    End Function

    Public Function GetGuid(key As String) As Guid
        ' A missing key throws KeyNotFoundException from the indexer here, unlike GetValue.
        Dim value As String = Me(key).ToString()
        Dim result As Guid = Guid.Empty

        ' An unparsable value leaves result at Guid.Empty, since the TryParse outcome is not
        ' checked.
        Guid.TryParse(value, result)

        Return result
    End Function

    Public Function GetNullableGuid(key As String) As Guid?
        Dim value As String = Me(key).ToString()
        Dim result As Guid = Nothing

        If Not Guid.TryParse(value, result) Then
            Return Nothing
        End If

        Return result
    End Function
End Class
