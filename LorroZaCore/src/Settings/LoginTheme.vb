' Login page appearance kept as one XML system setting under SETTING_ID. Load falls back to a new
' instance when nothing is stored, so the constructor's white background and black text are the
' defaults, and Save writes the whole object back.
Imports System.Runtime.Serialization

Namespace Settings
<DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core")>
Public NotInheritable Class LoginTheme

  Private Const SETTING_ID As String = "web.ui.login.theme"

  Public Sub New()
    BackgroundColor = "#FFFFFF"
    TextColor = "#000000"
  End Sub

  <DataMember(Order:=1)>
  Public Property BackgroundColor As String

  <DataMember(Order:=2)>
  Public Property BackgroundImage As String

  <DataMember(Order:=3)>
  Public Property TextColor As String

  Public Shared Function Load() As LoginTheme
    Return SystemSetting.GetObject(Of LoginTheme)(SETTING_ID)
  End Function

  Public Sub Save()
    SystemSetting.SetObject(Of LoginTheme)(SETTING_ID, Me)
  End Sub

End Class
End Namespace
