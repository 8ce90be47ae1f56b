' Defines the base form element, with its label, form ID, tooltip and disabled flag. A feature
' exposes only the form ID to the designer, copying it from the target in Load and back in Save.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms

    Public Class FormElement
        Inherits Element
        ''' <summary>
        ''' Sets the defaults explicitly: no form ID, no tooltip, and not disabled.
        ''' </summary>
        Public Sub New()
            FormId = Nothing
            Tooltip = Nothing
            IsDisabled = False
        End Sub

        Public Property Label As String
        Public Property FormId As String
        Public Property Tooltip As String
        Public Property IsDisabled As Boolean
    End Class

    '''<summary>
    ''' Standard field property: the Form ID of a form element.
    ''' </summary>
    <ResourceAssignment(GetType(CanvasRx), "FormElement")>
    Public Class FormElementFeature
        Inherits Feature(Of FormElement)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Private backing store for FormID; the public property only passes values through to it.
        ''' </summary>
        Private Property _FormID As String
        <Modifiers.Order(1)>
        <StringEditor>
        Public Property FormID() As String
            Set(value As String)
                _FormID = value
            End Set
            Get
                Return _FormID
            End Get
        End Property

        Public Overrides Sub Load()
            FormID = Target.FormId
        End Sub
        Public Overrides Sub Save()
            Target.FormId = FormID
        End Sub

    End Class

End Namespace
