Imports System.Runtime.Serialization

Namespace Statistics
   
    ''' <summary>
    ''' Represents statistics collection and processing settings.
    ''' </summary>

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="StatisticsSettings")>
    Public NotInheritable Class StatisticsSettingsDTO

        ''' <summary>
        ''' DataContractSerializer does not call this constructor when deserializing. The True
        ''' default applies only to objects built in code, and Enabled reads False if a message
        ''' omits it.
        ''' </summary>
        Public Sub New()
            Enabled = True
        End Sub
        
        ''' <summary>
        ''' Indicates whether collection and processing are enabled.
        ''' </summary>

        <DataMember()>
        Public Property Enabled() As Boolean

        ''' <summary>
        ''' Gets or sets the server URL.
        ''' </summary>

        <DataMember()>
        Public Property ServerURL() As String

        ''' <summary>
        ''' Gets or sets the collection interval in days.
        ''' </summary>

        <DataMember()>
        Public Property Interval() As Integer

        ''' <summary>
        ''' Indicates whether system information is obfuscated.
        ''' </summary>

        <DataMember()>
        Public Property Anonymize() As Boolean

    End Class

End Namespace
