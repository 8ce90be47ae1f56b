' Two features expose an entity type's canvas documents to the client: FeatureCanvasProperties
' uses the properties canvas and FeatureCanvasCreate uses the create canvas. Each one loads only
' when the target exists and its canvas is a CanvasDocument. Each sends the document id on init
' and returns that id with a HasChanged flag as result data. HasChanged starts False, and nothing
' in this file sets it to True.
Imports Sydatra
Imports LorroZa.Models.Common
Imports LorroZa.Core
Imports LorroZa.Core.Canvas

Namespace EntityTypes
    Public Class FeatureCanvasProperties
        Inherits Feature(Of LorroZa.Core.EntityType)

        Public Property HasChanged As Boolean = False

        Public Function GetDocument() As CanvasDocument
            Return Target.PropertiesCanvas
        End Function

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' TypeOf ... Is gives False for Nothing, so this also rejects a missing canvas, the
            ' case where GetDocument().Id would fail.
            Return Target IsNot Nothing AndAlso TypeOf Target.PropertiesCanvas Is CanvasDocument
        End Function

        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) _
            From {
                {"documentId", GetDocument().Id}
            }
        End Function

        Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) _
            From {
                {"documentId", GetDocument().Id},
                {"hasChanged", HasChanged}
            }
        End Function

    End Class

    Public Class FeatureCanvasCreate
        Inherits Feature(Of LorroZa.Core.EntityType)

        Public Property HasChanged As Boolean = False

        Public Function GetDocument() As CanvasDocument
            Return Target.CreateCanvas
        End Function

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' Same rule as the properties feature, applied to the create canvas.
            Return Target IsNot Nothing AndAlso TypeOf Target.CreateCanvas Is CanvasDocument
        End Function

        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) _
            From {
                {"documentId", GetDocument().Id}
            }
        End Function

        Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) _
            From {
                {"documentId", GetDocument().Id},
                {"hasChanged", HasChanged}
            }
        End Function

    End Class

End Namespace
