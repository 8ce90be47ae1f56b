' Settings for sending statistics to a server, stored as XML in one system setting. Load returns a
' new instance when nothing is stored, so the constructor supplies the defaults: enabled, the
' built-in server address, and an Interval of 24 * 60 = 1440.
Imports System.Runtime.Serialization
Imports LorroZa.Core.Settings

Namespace Statistics
<DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core", Name:="StatisticsSettings")>
Public NotInheritable Class StatisticsSettings

  Private Const SETTINGS_ID As String = "statistics.settings"
  Private Const DEFAULT_URL As String = "https://services.veldemex.app/site/plugins/elixir/v1"

  Public Sub New()
    Enabled = True
    ServerURL = DEFAULT_URL
    Interval = 24 * 60
  End Sub

  <DataMember(Order:=1)>
  Public Property Enabled As Boolean

  <DataMember(Order:=2)>
  Public Property ServerURL As String

  <DataMember(Order:=3)>
  Public Property Interval As Integer

  ''' <summary>
  ''' False and Nothing are left out of the XML, and when absent they read back as False and
  ''' Nothing.
  ''' </summary>
  <DataMember(Order:=4, EmitDefaultValue:=False)>
  Public Property Anonymize As Boolean

  <DataMember(Order:=5, EmitDefaultValue:=False)>
  Public Property LastUpdate As DateTime?

  Public Shared Function Load() As StatisticsSettings
    Return SystemSetting.GetObject(Of StatisticsSettings)(SETTINGS_ID)
  End Function

  Public Sub Save()
    SystemSetting.SetObject(Of StatisticsSettings)(SETTINGS_ID, Me)
  End Sub

End Class
End Namespace
