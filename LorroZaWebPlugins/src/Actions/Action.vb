' Data for one action: its id, the owning plugin's id, and an ordered parameter list that starts
' empty rather than Nothing.
Imports Sydatra.Client

Namespace Actions

    Public Class Action

#Region "Constructor"

        Public Sub New()

        End Sub

#End Region

#Region "Properties"

        Public Property Id As String
        Public Property PluginId As String
        Public Property Parameters As New List(Of ActionParameter)

#End Region

    End Class

End Namespace
