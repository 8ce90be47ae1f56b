' Two plain property bags for licensing: one holds the licensing settings and the other describes
' one licensing event and its outcome.
Imports Sydatra.Services
Imports LorroZa.Services.Licensing

Namespace Licensing

    Public NotInheritable Class LicensingSettingsUIO

        ''' <summary>
        ''' A new settings object starts enabled unless the caller sets this to False.
        ''' </summary>
        Public Property Enabled As Boolean = True
        Public Property ServerURL As String
        Public Property Interval As Integer 
        Public Property NotifyInterval As Integer
        Public Property NotifyOnError As String

    End Class

    Public Class LicensingEventUIO

        Public Property EventId As Long
        Public Property EventDate As Date
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Details As String
        Public Property Url As String

    End Class

End Namespace
