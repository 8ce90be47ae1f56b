' Edits a TextField's context ID, security and read-only flags, and value. Load and Save copy
' these four properties in both directions. RegisterDynamics adds Value on the client side and
' IsReadOnly on the server side after the base registrations.
Imports System.Linq.Expressions
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms

    <ResourceAssignment(GetType(CanvasRx), "TextField")>
    Public Class TextFieldFeature
        Inherits ComponentFeatureBase(Of TextField, TextFieldDTO)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <StringEditor()>
        Public Property ContextID As String
        <BooleanEditor()>
        Public Property EnforceSecurity As Boolean
        <BooleanEditor()>
        Public Property IsReadOnly As Boolean
        ''' <summary>
        ''' The only editor in this feature set to allow data tags.
        ''' </summary>
        <StringEditor(AllowDataTags:=True)>
        Public Property Value As String

        Public Overrides Sub Load()
            ContextID = Target.ContextID
            EnforceSecurity = Target.EnforceSecurity
            IsReadOnly = Target.IsReadOnly
            Value = Target.Value
        End Sub

        Public Overrides Sub Save()
            Target.ContextID = ContextID
            Target.EnforceSecurity = EnforceSecurity
            Target.IsReadOnly = IsReadOnly
            Target.Value = Value
        End Sub

        ''' <summary>
        ''' The base call comes first so its registrations are kept; only Value and IsReadOnly are
        ''' added here.
        ''' </summary>
        Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of TextField, TextFieldDTO))
            MyBase.RegisterDynamics(e)
            e.RegisterClient(Function(o) o.Value)
            e.RegisterServer(Function(o) o.IsReadOnly)
        End Sub

    End Class
End Namespace
