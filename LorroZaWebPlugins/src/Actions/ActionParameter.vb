' One action parameter: a name, a display label, an integer type code, and an untyped value that
' ActionFeature reads by position.
Namespace Actions

    Public Class ActionParameter

#Region "Constructor"

        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        Public Property Name As String
        Public Property Label As String
        Public Property Type As Integer
        Public Property Value As Object

#End Region

    End Class

End Namespace
