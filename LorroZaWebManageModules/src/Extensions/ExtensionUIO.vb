' A plain property bag for an extension's editable fields in the management UI, with no logic of
' its own.
Namespace Extensions

    Public Class ExtensionUIO

        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property CustomID As String
        Public Property DatabaseName As String
        Public Property IsListData As Boolean


    End Class

End Namespace
