Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings

    ''' <summary>
    ''' Represent the properties for a statistics settings object.
    ''' </summary>
    Public NotInheritable Class StatisticsSettingsUIO

        ''' <summary>
        ''' Gets or sets the flag for enabling sharing statistics.
        ''' </summary>
        Public Property Enabled As Boolean

        ''' <summary>
        ''' Gets or sets the server URL.
        ''' </summary>
        Public Property ServerURL As String

        ''' <summary>
        ''' Gets or sets the interval (number of hours) for sending statistics.
        ''' </summary>
        Public Property Interval As Integer

        ''' <summary>
        ''' Gets or sets the anonymous flag for sharing the Organization name and address information.
        ''' </summary>
        Public Property Anonymize As Boolean
    End Class
End Namespace
