' Exposes the canvas chosen on a canvas-type explorer folder form as an editable property.
' LoadForm fills it from the target's form, and MeetsLoadConditions limits the feature to existing
' canvas forms.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources
Imports LorroZa.Services.Canvas

Namespace ExplorerModel
    <ResourceAssignment(GetType(Features), "CanvasForm")>
    Public Class ExplorerFolderCanvas
        Inherits ExplorerFolderBaseFeature


        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        <Order(1), CanvasEditor(CanvasType.Form)>
        Public Property CanvasId As Guid?


        Private ReadOnly Property Form As CanvasFormUIO
            Get
                Return Target.Form
            End Get
        End Property

#Region " Overrides "

        Public Overrides Sub LoadForm()
            ' Copies the canvas stored on the target's form into the editor property; this class
            ' overrides no SaveForm.
            CanvasId = Form.CanvasId
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            ' Both checks must pass: the form must be of type "canvas", and a folder that still
            ' needs creating is excluded.
            Return IsFormTypeOf("canvas") AndAlso Not IsCreateRequired()

        End Function

#End Region

    End Class
End Namespace
