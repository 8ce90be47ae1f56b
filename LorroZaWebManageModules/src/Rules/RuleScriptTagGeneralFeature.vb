' Editing feature for a rule script tag, registered under the "RuleScript" feature resource. Load
' and Save copy the same three fields, Name, Color and Description, between the feature and the
' target, and the result data hands back the tag's Id.
Imports LorroZa.Services.Rules
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Rules

    <ResourceAssignment(GetType(Web.Resources.Features), "RuleScript")>
    Public Class RuleScriptTagGeneralFeature
        Inherits Feature(Of RuleScriptTagUIO)

        Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Public Property Id As Guid?


        <Order(1)>
        <Required>
        <StringEditor(Max:=50)>
        <MapErrorCodes(Tokens.ErrorCodes.NameAlreadyInUse)>
        Public Property Name As String


        ''' <summary>
        ''' Only inline colour values are offered; theme colours are turned off in the editor, and
        ''' InvalidColor errors are mapped to this property.
        ''' </summary>
        <Category("General")>
        <Order(2)>
        <ColorEditor(AllowInlineColors:=True, AllowThemeColors:=False)>
        <MapErrorCodes(Tokens.ErrorCodes.InvalidColor)>
        Public Property Color As String

        <Order(3)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String


        Public Overrides Function GetResultData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                    {"id", Me.Target.Id}
                }
        End Function

        Public Overrides Sub Load()
            With Me.Target
                Me.Id = .Id
                Me.Name = .Name
                Me.Color = .Color
                Me.Description = .Description

            End With
        End Sub


        Public Overrides Sub Save()
            With Me.Target
                .Name = Me.Name
                .Color = Me.Color
                .Description = Me.Description

            End With
        End Sub

        ''' <summary>
        ''' Reports whether the arbiter still has to create the tag, read through the context rather
        ''' than a direct Arbiter property.
        ''' </summary>
        Public Function IsCreate() As Boolean
            Return Me.Context.Arbiter.IsCreateRequired
        End Function

    End Class

End Namespace
