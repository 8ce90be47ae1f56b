' Edits a document folder: whether uploads are allowed, its default and fallback document types,
' and its view. LoadForm copies these from the target's FileFolderFormUIO. It takes ViewId from
' the built-in or custom view field, depending on UseBuiltInView. SaveForm writes back everything
' except ViewId. The document type id travels with two name properties that its selector editor
' refers to. The view editor is shown through ShouldDisplayCustomViewEditor.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace ExplorerModel
    <ResourceAssignment(GetType(Features), "DocumentFolder")>
    Public Class ExplorerFolderDocumentFolder
        Inherits ExplorerFolderBaseFeature


        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' Gets or sets a boolean value indicating whether the related explorer folder allows uploads, required.
        ''' </summary>
        <Order(1),
        OnChangePostback(False),
        BooleanEditor>
        Public Property AllowUploads As Boolean

        ''' <summary>
        ''' The selector names the two string properties below as its companions. Both are loaded
        ''' and saved together with this id.
        ''' </summary>
        <Order(2),
        MapErrorCodes(10),
        DocumentTypeSelectorEditor("DefaultDocTypeName", "FallbackDocTypeName")>
        Public Property DefaultDocTypeId As Integer?

        Public Property DefaultDocTypeName As String

        Public Property FallbackDocTypeName As String

        <Order(1),
        OnChangePostback(False),
        BooleanEditor("Built-In View", "Custom View")>
        Public Property UseBuiltInView As Boolean

        <Order(2),
        Ignore("ShouldDisplayCustomViewEditor", False),
        ViewEditor>
        Public Property ViewId As Integer

        Private ReadOnly Property Form As FileFolderFormUIO
            Get
                Return Target.Form
            End Get
        End Property

        ''' <summary>
        ''' Fields are copied in the order shown. UseBuiltInView is set before the branch that uses
        ''' it: True takes Form.BuiltInViewId, False takes Form.ViewId.
        ''' </summary>
        Public Overrides Sub LoadForm()

            AllowUploads = Form.AllowUploads
            UseBuiltInView = Form.UseBuiltInView
            DefaultDocTypeId = Form.DefaultDocTypeId
            DefaultDocTypeName = Form.DefaultDocTypeName
            FallbackDocTypeName = Form.FallbackDocTypeName
            If UseBuiltInView Then
                ViewId = Form.BuiltInViewId
            Else
                ViewId = Form.ViewId
            End If

        End Sub

        ''' <summary>
        ''' The same five values that LoadForm read are written back, excluding ViewId.
        ''' </summary>
        Public Overrides Sub SaveForm()

            Form.AllowUploads = AllowUploads
            Form.UseBuiltInView = UseBuiltInView
            Form.DefaultDocTypeId = DefaultDocTypeId
            Form.DefaultDocTypeName = DefaultDocTypeName
            Form.FallbackDocTypeName = FallbackDocTypeName

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            Return IsFormTypeOf("file.folder") AndAlso Not IsCreateRequired()

        End Function

        ''' <summary>
        ''' Depends only on the view flag, unlike the document explorer's version, which also checks
        ''' IsCreateRequired.
        ''' </summary>
        Public Function ShouldDisplayCustomViewEditor() As Boolean
            Return Not UseBuiltInView
        End Function


    End Class
End Namespace
