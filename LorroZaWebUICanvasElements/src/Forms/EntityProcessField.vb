' Pairs the built-in process field with a feature exposing four toggles that choose which of its
' process, key, stage and status parts are shown. Load copies the four flags from the field into
' the editor properties, and Save writes them back one by one, so both methods must change
' together when a toggle is added. The field defaults every toggle to True and starts at its
' maximum height of 150.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI.Queries

Namespace Forms

    <ResourceAssignment(GetType(CanvasRx), "ProcessField")>
    Public Class EntityProcessFieldFeature
        Inherits Feature(Of EntityProcessField)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Orders 3 to 6 place these toggles after any editors with lower orders.
        ''' </summary>
        <Order(3)>
        <BooleanEditor()>
        Public Property ShowProcess As Boolean

        <Order(4)>
        <BooleanEditor()>
        Public Property ShowKey As Boolean

        <Order(5)>
        <BooleanEditor()>
        Public Property ShowStage As Boolean

        <Order(6)>
        <BooleanEditor()>
        Public Property ShowStatus As Boolean

        Public Overrides Sub Load()
            Me.ShowProcess = Target.ShowProcess
            Me.ShowKey = Target.ShowKey
            Me.ShowStage = Target.ShowStage
            Me.ShowStatus = Target.ShowStatus
        End Sub

        Public Overrides Sub Save()
            Target.ShowProcess = Me.ShowProcess
            Target.ShowKey = Me.ShowKey
            Target.ShowStage = Me.ShowStage
            Target.ShowStatus = Me.ShowStatus
        End Sub

    End Class

    Public Class EntityProcessField
        Inherits BuiltInField

        Public Sub New()

            'Default Values
            ComponentName = "Entity Process Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.EntityProcessField"
            ' Opens at the maximum of 150 and can be shrunk to 50 but not below.
            Height = 150
            MinHeight = 50
            MaxHeight = 150

            'Settings
            ShowProcess = True
            ShowKey = True
            ShowStage = True
            ShowStatus = True

        End Sub

        'Hydratable Properties
        Public Property EntityTypeId As Integer?
        Public Property KeyIcon As String
        Public Property KeyName As String
        Public Property ProcessName As String
        ''' <summary>
        ''' Nullable ids let an absent stage or status differ from id 0.
        ''' </summary>
        Public Property StageId As Integer?
        Public Property StageIcon As String
        Public Property StageName As String
        Public Property StatusId As Integer?
        Public Property StatusIcon As String
        Public Property StatusName As String

        <MapsToAttribute>
        Public Property ShowProcess As Boolean

        <MapsToAttribute>
        Public Property ShowKey As Boolean

        <MapsToAttribute>
        Public Property ShowStage As Boolean

        <MapsToAttribute>
        Public Property ShowStatus As Boolean

    End Class

End Namespace
