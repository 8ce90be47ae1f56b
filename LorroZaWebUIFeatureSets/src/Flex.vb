' Holds a feature's flex values and handlers, each looked up by id, with Handlers kept out of
' Newtonsoft.Json output by JsonIgnore. SetValue and GetValue act only on ids already in Values:
' an unknown id is never added, and reading it returns Nothing or the default of T.
Imports Newtonsoft.Json

Public Class Flex
    Private _values As FlexValueCollection = New FlexValueCollection()
    Private _handlers As FlexHandlerCollection = New FlexHandlerCollection()

    Public ReadOnly Property Values As FlexValueCollection
        Get
            Return _values
        End Get
    End Property

    <JsonIgnore()>
    Public ReadOnly Property Handlers As FlexHandlerCollection
        Get
            Return _handlers
        End Get
    End Property

    Public Sub SetValue(id As String, value As IConvertible)
        If Values.ContainsKey(id) Then
            Values(id).Value = value
        End If
    End Sub

    Public Function GetValue(id As String) As Object
        Dim value As Object = Nothing

        If Values.ContainsKey(id) Then
            value = Values(id).Value
        End If

        Return value
    End Function

    Public Function GetValue(Of T)(id As String) As T
        Dim value As T = Nothing

        If Values.ContainsKey(id) Then
            ' DirectCast throws InvalidCastException if the stored value is not already of type T.
            value = DirectCast(Values(id).Value, T)
        End If

        Return value
    End Function
End Class
