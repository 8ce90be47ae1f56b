' A designer feature for a folder whose form is a DesignableListForm. MeetsLoadConditions checks
' the form type. Populate reverts the canvas document and Save commits it, both by document id
' through CanvasUIService. Init and result data sent to the client are the same dictionary of
' entity type, document and extension ids.
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Explorer
Imports LorroZa.Models.Common
Imports LorroZa.Web
Imports LorroZa.Web.UI.Canvas

Namespace ExplorerModel.Forms
    Public Class FeatureFormDesign
        Inherits Feature(Of ExplorerFolder)

        Private _form As DesignableListForm = Nothing

        Public ReadOnly Property Form As DesignableListForm
            Get
                ' The cast is cached after the first call; DirectCast throws for any other form
                ' type, so callers rely on MeetsLoadConditions passing first.
                If _form Is Nothing Then _form = DirectCast(Target.Form, DesignableListForm)
                Return _form
            End Get
        End Property


        Public Function GetDocument() As CanvasDocument

            Return (TryCast(Target.Form, LorroZa.Core.Explorer.DesignableListForm).Document)

        End Function


        Public Overrides Sub Populate()
            CanvasUIService.RevertDocument(GetDocument().Id)
        End Sub

        Public Overrides Sub Save()
            CanvasUIService.CommitDocument(GetDocument().Id)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' The null-conditional yields Nothing when Target is Nothing, so the check returns
            ' False instead of throwing.
            Return Target?.Form IsNot Nothing AndAlso TypeOf Target.Form Is DesignableListForm
        End Function


        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"entityTypeId", Target.GetEntityTypeID},
                {"documentId", Form.Document.Id},
                {"extensionId", Form.Extension.Id}
            }
        End Function

        Public Overrides Function GetClientResultData() As Dictionary(Of String, Object)
            Return GetClientInitData()
        End Function

    End Class
End Namespace
