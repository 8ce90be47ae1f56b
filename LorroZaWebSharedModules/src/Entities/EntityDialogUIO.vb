' Data carried by an entity dialog and shared by its features. Extra entity values sit in a
' string-keyed dictionary with a typed getter.
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Web.UI.Canvas

Namespace Entities
    Public Class EntityDialogUIO
        Public Property Document As Document
        Public Property EntityId As Integer?
        Public Property EntityName As String
        Public Property EntityTypeId As Integer
        Public Property EntityTypeName As String
        Public Property Properties As EntityPropertiesUIO
        Public Property Security As SecurityUIO
        Public Property Tags As List(Of String)
    End Class

    Public NotInheritable Class EntityPropertiesUIO
        Inherits Dictionary(Of String, Object)
        ''' <summary>
        ''' A missing key gives the default of T: Nothing for String, and the zero value for
        ''' DateTime. A present value of another type throws InvalidCastException from DirectCast.
        ''' </summary>
        Public Function GetValue(Of T)(ByVal key As String) As T
            Dim value As T = Nothing
            If Me.ContainsKey(key) Then
                value = DirectCast(Me.Item(key), T)
            End If
            Return value
        End Function
    End Class
End Namespace
