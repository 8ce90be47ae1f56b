' Maintenance mode settings stored as XML in one system setting: an optional start time, a message
' and a set of user IDs. Load returns a fresh instance with an empty set when nothing is stored,
' and Save replaces the stored value.
Imports System.Runtime.Serialization

Namespace Settings
<DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core")>
Public NotInheritable Class MaintenanceSettings

  Private Const SETTING_ID As String = "maintenance.mode.settings"

  Public Sub New()
    Users = New UserIDs
  End Sub

  <DataMember(Order:=1)>
  Public Property StartAt As DateTime?

  <DataMember(Order:=2)>
  Public Property Message As String

  <DataMember(Order:=3)>
  Public Property Users As UserIDs

  Public Shared Function Load() As MaintenanceSettings
    Return SystemSetting.GetObject(Of MaintenanceSettings)(SETTING_ID)
  End Function

  Public Sub Save()
    SystemSetting.SetObject(Of MaintenanceSettings)(SETTING_ID, Me)
  End Sub

  ''' <summary>
  ''' Serialized as a list of ID elements, and as a HashSet it drops duplicate IDs.
  ''' </summary>
  <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.2/Core", ItemName:="ID")>
  Public NotInheritable Class UserIDs
    Inherits HashSet(Of Integer)
  End Class

End Class
End Namespace
