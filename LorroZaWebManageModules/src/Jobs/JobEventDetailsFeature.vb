Imports LorroZa.Web.UI.FeatureSets

Namespace Jobs
    ''' <summary>
    ''' Renders the "Details" section of the event notification contents of
    ''' a job event.
    ''' </summary>
    <AceTextEditor("Text", ReadOnly:=True)> _
    Public Class JobEventDetailsFeature
        Inherits Web.UI.FeatureSets.Feature(Of JobEventUIO)

        ''' <summary>
        '''   Creates a new instance of the class.
        ''' </summary>
        ''' <param name="target">The Feature Set context object.</param>
        Public Sub New(ByVal target As Web.UI.FeatureSets.TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' The class-level AceTextEditor attribute refers to this property by the string "Text", so
        ''' a rename must update both.
        ''' </summary>
        Public Property Text As String

        ''' <summary>
        '''   Loads configuration data into the context.
        ''' </summary>
        Public Overrides Sub Load()
            Text = Target.Details
        End Sub

        ''' <summary>
        '''   Gets a flag that indicates whether the feature set is relevant given the state of
        ''' <see cref="Web.UI.FeatureSets.TargetContext.Target" />.
        ''' </summary>
        ''' <returns>
        '''   A flag that indicates whether the target object qualifies for the feature set.
        ''' </returns>
        Public Overrides Function MeetsLoadConditions() As Boolean
            ' The section is hidden when Details is Nothing or empty, so a blank read-only panel
            ' is never shown.
            Return Not String.IsNullOrEmpty(Target.Details)
        End Function
    End Class
End Namespace
