' Edits a list-data explorer folder: its list extension, create/delete/edit permissions, canvas
' and view. Unlike the other folder features, it overrides Load and Save and handles a target that
' has no form yet. With no form, only the extension id passes through Target. Once a form exists,
' the view and permissions go to the form. IsListDataSet and IsCanvasVisible drive the Lock and
' Ignore attributes. MeetsLoadConditions checks only the form type, so the feature also loads when
' creation is required.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources
Imports LorroZa.Services.Canvas

Namespace ExplorerModel

    <ResourceAssignment(GetType(Features), "ListData")>
    Public Class ExplorerFolderListData
        Inherits ExplorerFolderBaseFeature


        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' The Lock disables this editor once the form has an extension, so the extension can be
        ''' picked only before that.
        ''' </summary>
        <Order(1),
        Required,
        Lock("IsListDataSet", True, Disabled:=True),
        LdeSelectionEditor("ExtensionName", Nothing)>
        Public Property ExtensionId As Integer?

        Public Property ExtensionName As String

        ''' <summary>
        ''' This and the next two permission editors share the same Ignore condition, tied to
        ''' IsCreateRequired.
        ''' </summary>
        <Order(1), Ignore("IsCreateRequired", True), BooleanEditor>
        Public Property AllowCreate As Boolean

        <Order(2), Ignore("IsCreateRequired", True), BooleanEditor>
        Public Property AllowDelete As Boolean

        <Order(3), Ignore("IsCreateRequired", True), BooleanEditor>
        Public Property AllowEdit As Boolean

        ''' <summary>
        ''' The editor passes "extensionId" as the property holding the list extension. The canvas
        ''' stays hidden until IsCanvasVisible is True.
        ''' </summary>
        <Order(4),
            Ignore("IsCanvasVisible", False),
            CanvasEditor(CanvasType.ListData, IsListBased:=True, ExtensionIdProp:="extensionId")>
        Public Property CanvasId As String

        <Order(5), Ignore("IsListDataSet", False), ViewEditor>
        Public Property ViewId As Integer?

        ''' <summary>
        ''' Has no editor attribute; it is only carried through Load and Save.
        ''' </summary>
        Public Property ViewStateId As String

        Private ReadOnly Property Form As ListDataFormUIO
            Get
                Return Target.Form
            End Get
        End Property

        ''' <summary>
        ''' With a form present, every value is read from it, and the canvas id is turned into text
        ''' to fit this String property. Without a form, only the extension id is read, from Target.
        ''' </summary>
        Public Overrides Sub Load()

            If Form IsNot Nothing Then
                CanvasId = Form.CanvasId.ToString()
                ViewId = Form.ViewId
                ViewStateId = Form.ViewStateId
                ExtensionId = Form.ExtensionId
                ExtensionName = Form.ExtensionName
                AllowCreate = Form.AllowCreate
                AllowDelete = Form.AllowDelete
                AllowEdit = Form.AllowEdit
            Else
                ExtensionId = Target.ExtensionId
            End If

        End Sub

        ''' <summary>
        ''' With a form present, ExtensionId and CanvasId are not written back. Without a form, only
        ''' the chosen extension is stored on Target.
        ''' </summary>
        Public Overrides Sub Save()

            If Form IsNot Nothing Then
                Form.ViewId = ViewId
                Form.ViewStateId = ViewStateId
                Form.AllowCreate = AllowCreate
                Form.AllowDelete = AllowDelete
                Form.AllowEdit = AllowEdit
            Else
                Target.ExtensionId = ExtensionId
            End If

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            Return IsFormTypeOf("list.data")

        End Function

        ''' <summary>
        ''' Returns False when there is no form. Otherwise it returns True once the form's
        ''' ExtensionId is set.
        ''' </summary>
        Public Function IsListDataSet() As Boolean
            If Form IsNot Nothing Then
                Return Form.ExtensionId IsNot Nothing
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' For example, an existing folder whose form has an extension gives True. A folder that
        ''' still needs creating gives False, whatever its extension.
        ''' </summary>
        Public Function IsCanvasVisible() As Boolean
            Return (Not IsCreateRequired()) AndAlso IsListDataSet()
        End Function

    End Class
End Namespace
