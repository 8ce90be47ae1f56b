' Holds the feature panels for editing an explorer folder's form. The base feature runs Load and
' Save only when the folder has a form, and passes the work to the overridable LoadForm and
' SaveForm hooks. The form type comes from the form itself or, when there is none, from
' FormTypeId. ExplorerFolderCustomUrl uses these hooks to edit a custom form's URL and navigation
' flag.
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace ExplorerModel
    Public Class ExplorerFolderBaseFeature
        Inherits Feature(Of ExplorerFolderUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        Private ReadOnly Property Form As FormUIO
            Get
                Return Target.Form
            End Get
        End Property

        ''' <summary>
        ''' MyBase.Load is not called here, unlike in the event features.
        ''' </summary>
        Public Overrides Sub Load()
            If Form IsNot Nothing Then
                LoadForm()
            End If
        End Sub

        ''' <summary>
        ''' Empty hooks; subclasses override them to copy form fields into and out of the feature.
        ''' </summary>
        Public Overridable Sub LoadForm()

        End Sub

        Public Overrides Sub Save()
            If Form IsNot Nothing Then
                SaveForm()
            End If
        End Sub

        Public Overridable Sub SaveForm()

        End Sub

        ''' <summary>
        ''' Example: a folder without a form and with FormTypeId "custom" returns "custom". With a
        ''' form, the form's Type.CustomID is returned instead.
        ''' </summary>
        Public Function GetFormType() As String
            Dim formType As String = Nothing

            If Target.Form Is Nothing Then
                formType = Target.FormTypeId
            Else
                formType = Target.Form.Type.CustomID
            End If

            Return formType
        End Function

        Protected Function IsFormTypeOf(formTypeId As String) As Boolean
            ' True when the form's type matches, or when the folder has no form and FormTypeId
            ' matches, so a folder without a form can still match by FormTypeId.
            Return (Form IsNot Nothing AndAlso Form.Type.CustomID = formTypeId) _
                OrElse (Form Is Nothing AndAlso Target.FormTypeId = formTypeId)
        End Function
    End Class

    <ResourceResolvers.ResourceAssignment(GetType(Features), "CustomForm")>
    Public Class ExplorerFolderCustomUrl
        Inherits ExplorerFolderBaseFeature

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        <Order(1)>
        <BooleanEditor>
        Public Property HideNavigation As Boolean

        <Order(1)>
        <TextAreaEditor(AllowDataTags:=True)>
        Public Property Url As String

        ''' <summary>
        ''' This hides the base Form with a typed view. CType throws InvalidCastException if the
        ''' form is a different class.
        ''' </summary>
        Private ReadOnly Property Form As CustomFormUIO
            Get
                Return CType(Target.Form, CustomFormUIO)
            End Get
        End Property

        Public Overrides Sub LoadForm()
            With Form
                Url = .URL
                HideNavigation = .IsNavigationHidden
            End With
        End Sub

        Public Overrides Sub SaveForm()
            With Form
                .URL = Url
                .IsNavigationHidden = HideNavigation
            End With
        End Sub

        ''' <summary>
        ''' Loads only for folders whose form type is "custom", and only when IsCreateRequired
        ''' reports False.
        ''' </summary>
        Public Overrides Function MeetsLoadConditions() As Boolean
            Return IsFormTypeOf("custom") AndAlso Not IsCreateRequired()
        End Function
    End Class
End Namespace
