' Presents a job's name, script, run-as identity, description and notification recipients as
' editable fields, copying them from the target job in Load and back in Save. Attributes on each
' property choose its editor, its order and its mapped error codes. The Required and Ignore
' modifiers name the public predicates RequireRunAs and RequireNotify as strings, so those methods
' must keep their names. RunAsDefault and ScriptName are companion values that the run-as and
' script editors refer to by name.
Imports LorroZa.Services.Jobs
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Jobs

<ResourceAssignment(GetType(Web.Resources.Features), "Job")>
Public Class JobGeneralFeature
    Inherits Feature(Of JobUIO)

    Public Sub New(target As TargetContext)
        MyBase.New(target)
    End Sub

    <Editors.Modifiers.Order(1)>
    <Editors.Modifiers.Required()>
    <Editors.Modifiers.MapErrorCodes(2)>
    <StringEditor(Max:=50)>
    Public Property Name() As String
    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Required()>
    <Editors.Modifiers.MapErrorCodes(20)>
    <RuleScriptSelectorEditor("ScriptName", Nothing)>
    Public Property ScriptId() As Guid?
    Public Property ScriptName() As String

    <Editors.Modifiers.Order(4)>
    <Editors.Modifiers.Required("RequireRunAs", True)>
    <Editors.Modifiers.MapErrorCodes(4)>
    <IdentitySelectionEditor(DefaultTextProperty:="RunAsDefault", SelectionType:=IdentitySelectionType.User)>
    Public Property RunAs() As String
    Public Property RunAsDefault() As String

    <Editors.Modifiers.Order(5)>
    <Editors.Modifiers.MapErrorCodes(3)>
    <TextAreaEditor()>
    Public Property Description() As String

    <Editors.Modifiers.Order(1)>
    <Editors.Modifiers.Ignore("RequireNotify", False)>
    <Editors.Modifiers.MapErrorCodes(5)>
    <IdentitySelectionEditor()>
    Public Property NotifyOnError() As String
    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Ignore("RequireNotify", False)>
    <Editors.Modifiers.MapErrorCodes(6)>
    <IdentitySelectionEditor()>
    Public Property NotifyOnSuccess() As String


    Public Overrides Sub Load()
        With Target
            Name = .Name
            Description = .Description
            RunAs = .RunAs
            RunAsDefault = .RunAsDefault
            NotifyOnError = .NotifyOnError
            NotifyOnSuccess = .NotifyOnSuccess
            ScriptId = .ScriptId
            ScriptName = .ScriptName
        End With
    End Sub

    ''' <summary>
    ''' Writes back every loaded field except RunAsDefault, which is only read from the target.
    ''' </summary>
    Public Overrides Sub Save()
        With Target
            .Name = Name
            .Description = Description
            .RunAs = RunAs
            .NotifyOnError = NotifyOnError
            .NotifyOnSuccess = NotifyOnSuccess
            .ScriptId = ScriptId
            .ScriptName = ScriptName
        End With
    End Sub

    ''' <summary>
    ''' Reads the recurrence stored on the target's schedule, not the value being edited in the
    ''' schedule feature, so a change there is seen here only after it is saved.
    ''' </summary>
    Public Function RequireNotify() As Boolean
        Return Target.Schedule.Recurrence <> Recurrence.OnDemand
    End Function

    Public Function RequireRunAs() As Boolean
        Return String.IsNullOrWhiteSpace(Target.RunAsDefault)
    End Function

End Class
End Namespace
