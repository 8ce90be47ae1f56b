' Edits the settings of a content-list explorer folder: child creation, the prompt after creating,
' the double-click action and the view. LoadForm and SaveForm copy the same four pairs between
' these properties and the target's ContentListFormUIO, in opposite directions.
' AllowCreateChildren maps to the form's AllowCreateEntity. SetInitializationData supplies the
' option list that the DoubleClickMode editor looks up by key.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace ExplorerModel
    <ResourceAssignment(GetType(Features), "ContentList")>
    Public Class ExplorerFolderContentList
        Inherits ExplorerFolderBaseFeature


        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' Gets or sets a boolean value indicating whether the related explorer folder allows the creation of child entites, required.
        ''' </summary>
        <Order(1),
        OnChangePostback(False),
        BooleanEditor>
        Public Property AllowCreateChildren As Boolean

        ''' <summary>
        ''' The Ignore condition names the AllowCreate function below, which reads the stored form's
        ''' flag, not the AllowCreateChildren value being edited.
        ''' </summary>
        <Order(2),
        Ignore("AllowCreate", False),
        BooleanEditor>
        Public Property PromptAfterCreate As Boolean

        <Order(3),
        ListEditor("doubleClickMode")>
        Public Property DoubleClickMode As DoubleClickMode

        <Order(1), ViewEditor>
        Public Property ViewId As Integer

        Private ReadOnly Property Form As ContentListFormUIO
            Get
                Return Target.Form
            End Get
        End Property

        ''' <summary>
        ''' The form's AllowCreateEntity becomes AllowCreateChildren; the other three values keep
        ''' their names.
        ''' </summary>
        Public Overrides Sub LoadForm()

            AllowCreateChildren = Form.AllowCreateEntity
            DoubleClickMode = Form.DoubleClickMode
            PromptAfterCreate = Form.PromptAfterCreate
            ViewId = Form.ViewId

        End Sub

        Public Overrides Sub SaveForm()

            Form.AllowCreateEntity = AllowCreateChildren
            Form.DoubleClickMode = DoubleClickMode
            Form.PromptAfterCreate = PromptAfterCreate
            Form.ViewId = ViewId

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            Return IsFormTypeOf("content.list") AndAlso Not IsCreateRequired()

        End Function

        ''' <summary>
        ''' The base data is added first. The "doubleClickMode" key must match the ListEditor key on
        ''' DoubleClickMode, and Dictionary.Add throws if that key is already present.
        ''' </summary>
        Protected Overrides Sub SetInitializationData(data As System.Collections.Generic.Dictionary(Of String, Object))

            MyBase.SetInitializationData(data)

            AddDoubleClickModeList(data)

        End Sub

        Public Function AllowCreate() As Boolean
            ' Returns False instead of failing when the target has no form yet.
            Return (Form IsNot Nothing) AndAlso (Form.AllowCreateEntity)
        End Function

        Private Sub AddDoubleClickModeList(ByVal data As Dictionary(Of String, Object))

            ' Each item pairs a display label with the enum value stored when it is picked.
            Dim lst As New EditorList
            lst.Add(New EditorListItem("Open Entity", DoubleClickMode.OpenEntity))
            lst.Add(New EditorListItem("Open Entity Properties", DoubleClickMode.OpenProperties))
            data.Add("doubleClickMode", lst)

        End Sub

    End Class
End Namespace
