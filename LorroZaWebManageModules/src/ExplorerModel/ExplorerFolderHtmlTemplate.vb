Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace ExplorerModel
    <ResourceAssignment(GetType(Features), "HtmlTemplate")>
    Public Class ExplorerFolderHtmlTemplate
        Inherits ExplorerFolderBaseFeature


        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' ResourcePath is named as the editor's companion property, and only the two listed
        ''' extensions are offered.
        ''' </summary>
        <Required(),
        ResourceSelectionEditor("ResourcePath", {".htm", ".html"})>
        Public Property ResourceId As Guid?

        Public Property ResourcePath As String

        Private ReadOnly Property Form As HtmlTemplateFormUIO
            Get
                Return Target.Form
            End Get
        End Property

        Public Overrides Sub LoadForm()

            ' With no resource on the form, both properties keep their defaults.
            If Form.ResourceId.HasValue Then
                ResourceId = Form.ResourceId
                ResourcePath = Form.ResourcePath
            End If

        End Sub

        Public Overrides Sub SaveForm()

            ' A cleared selection writes nothing, so the form's previous id and path stay in
            ' place.
            If ResourceId.HasValue Then
                Form.ResourceId = ResourceId
                Form.ResourcePath = ResourcePath
            End If

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            Return IsFormTypeOf("html.template") AndAlso Not IsCreateRequired()

        End Function


    End Class
End Namespace
