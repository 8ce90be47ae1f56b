' Shows the details of one job event as locked fields. Load copies the name, script, run-as
' identity, initiator and message from the JobEventUIO target, formats the start and end times as
' text, and maps the failure flag onto Status. Only Load is overridden here, and every property
' carries Lock.
Imports System.ComponentModel.DataAnnotations
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Jobs
    ''' <summary>
    ''' Exposes the job settings.
    ''' </summary>
    <ResourceAssignment(GetType(Features), "JobEvent")> _
    Public Class JobEventFeature
        Inherits Feature(Of JobEventUIO)

        ''' <summary>
        ''' Creates a new instance of the class.
        ''' </summary>
        ''' <param name="target">The Feature Set context object.</param>
        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        <Order(1),
         Lock,
         StringEditor()>
        Public Property Name() As String

        <Order(2),
         Lock,
         StringEditor()>
        Public Property ScriptName() As String

        <Order(3),
         Lock,
         StringEditor()>
        Public Property RunAs() As String

        <Order(4),
         Lock,
         StringEditor()>
        Public Property InitiatedBy() As String

        <Order(5),
         Lock,
         StringEditor()>
        Public Property DateStarted() As String

        <Order(6),
         Lock,
         StringEditor()>
        Public Property DateCompleted() As String

        ''' <summary>
        ''' Order numbering starts again at 1 here, so Status and Message share Order values with
        ''' Name and ScriptName.
        ''' </summary>
        <Order(1),
         Lock,
         BooleanEditor("Failed", "Succeeded")>
        Public Property Status As Boolean

        <Order(2),
         Lock,
         TextAreaEditor()>
        Public Property Message As String

        ''' <summary>
        ''' Loads Feature Set data.
        ''' </summary>
        Public Overrides Sub Load()
            Name = Target.JobName
            ScriptName = Target.ScriptName
            RunAs = Target.RunAs
            InitiatedBy = Target.InitiatedBy
            ' The format uses a 12-hour clock with an AM/PM designator and a month abbreviation,
            ' and the current culture decides the month and designator text.
            DateStarted = Target.DateStarted.ToString("MMM dd, yyyy hh:mm:ss tt")
            ' When the event has no completion time, DateCompleted is left as Nothing rather than
            ' formatted.
            DateCompleted = If(Target.DateCompleted.HasValue, Target.DateCompleted.Value.ToString("MMM dd, yyyy hh:mm:ss tt"), Nothing)
            Message = Target.Message
            ' Status takes Target.Failed directly, so True means the run failed. The editor labels
            ' are given as "Failed" and then "Succeeded".
            Status = Target.Failed
        End Sub
    End Class
End Namespace
