' Holds plain containers for dynamic mapping. A DynamicMap pairs a member path with a context id,
' and the two dictionary types name string-keyed tables of maps or of strings.
Imports Sydatra.Client
Imports LorroZa.Web.UI.FeatureSets

Namespace Dynamics

    Public Class DynamicMapsToTarget
        Inherits Dictionary(Of String, String)
    End Class

    Public Class DynamicMap
        Public Property Path As String
        Public Property ContextId As String

        Sub New()
        End Sub

        Sub New(ByVal path As String, ByVal contextId As String)
            Me.Path = path
            Me.ContextId = contextId
        End Sub
    End Class

    Public Class DynamicMapsToFeature
        Inherits Dictionary(Of String, DynamicMap)
    End Class

End Namespace
