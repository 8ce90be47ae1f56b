Imports Ar = LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Settings

    ''' <summary>
    ''' Represents the StatisticsSettings in the UI.
    ''' </summary>
    <ResourceAssignment(GetType(Ar.Features), "Statistics")>
    Public NotInheritable Class StatisticsSettingsFeature
        Inherits Feature(Of StatisticsSettingsUIO)

        ''' <summary>
        ''' Gets or sets the flag for enabling sharing statistics.
        ''' </summary>
        <Order(1)>
        <BooleanEditor>
        Public Property Enabled As Boolean

        ''' <summary>
        ''' Gets or sets the server URL.
        ''' </summary>
        <Order(2)>
        <StringEditor>
        <Required>
        <MapErrorCodes(1)>
        Public Property ServerURL As String

        ''' <summary>
        ''' Gets or sets the interval (number of hours) for sending statistics.
        ''' </summary>
        <Order(3)>
        <IntegerEditor>
        <Required>
        <MapErrorCodes(0)>
        Public Property Interval As Integer

        ''' <summary>
        ''' Gets or sets the anonymous flag for sharing the Organization name and address information.
        ''' </summary>
        <Order(4)>
        <BooleanEditor>
        Public Property Anonymize As Boolean

        ''' <summary>
        ''' The context is passed to the base Feature, which supplies Target to Load and Save.
        ''' </summary>
        Sub New(ByVal context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Load the data for the StatisticsSettings.
        ''' </summary>
        Public Overrides Sub Load()
            ' Load and Save handle the same four fields, matching the Order attributes 1 to 4.
            ' Keep the two lists in step.
            Me.Enabled = Me.Target.Enabled
            Me.ServerURL = Me.Target.ServerURL
            Me.Interval = Me.Target.Interval
            Me.Anonymize = Me.Target.Anonymize
        End Sub

        ''' <summary>
        ''' Save the user input data to the target object.
        ''' </summary>
        Public Overrides Sub Save()

            ' Interval, in hours, is copied as entered. Nothing here checks its range, so zero or
            ' negative values reach the service when the arbiter commits.
            Me.Target.Enabled = Me.Enabled
            Me.Target.ServerURL = Me.ServerURL
            Me.Target.Interval = Me.Interval
            Me.Target.Anonymize = Me.Anonymize

        End Sub
    End Class
End Namespace
