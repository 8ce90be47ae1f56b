' Holds the licensing options as a data-contract object persisted under one system-setting key.
' NotifyMessage is not a data member, so it is stored as a separate string value. Load reads the
' object first and then fills in the message, and Save writes both keys, so the two halves always
' travel together.
Imports System.Runtime.Serialization

Namespace Licensing

<DataContract([Namespace]:="http://schemas.garvira.com/v5.2/Core", Name:="LicensingSettings")> _
Public NotInheritable Class LicensingSettings

	#Region " Constants "

	Private Const SETTINGS_ID As String = "licensing.settings"
	Private Const MESSAGE_ID As String = "licensing.notification.message"
	Private Const DEFAULT_URL As String = "https://services.veldemex.app/site/plugins/elixir/v1"

	#End Region

	#Region " Properties "

	<DataMember(Order:=1)> _
	Public Property Enabled As Boolean = True

	<DataMember(Order:=2)> _
	Public Property ServerURL As String = DEFAULT_URL

	<DataMember(Order:=3)> _
	Public Property Interval As Integer = 120

	<DataMember(Order:=5)> _
	Public Property NotifyInterval As Integer = 1440

	''' <summary>
	''' With EmitDefaultValue off, this is left out of the serialized form while it is Nothing.
	''' </summary>
	<DataMember(Order:=6, EmitDefaultValue:=False)> _
	Public Property NotifyOnError As String

	<DataMember(Order:=7, EmitDefaultValue:=False)> _
	Public Property LastNotification As Date?

	<DataMember(Order:=8, EmitDefaultValue:=False)> _
	Public Property Released As Boolean

	''' <summary>
	''' Has no DataMember attribute, so it is excluded from the serialized object and persisted only
	''' under MESSAGE_ID.
	''' </summary>
	Public Property NotifyMessage As String

	#End Region

	#Region " Shared Methods "

	Public Shared Function Load() As LicensingSettings

		Dim lSettings As LicensingSettings = Settings.SystemSetting.GetObject(Of LicensingSettings)(SETTINGS_ID)
		lSettings.NotifyMessage = Settings.SystemSetting.GetStringValue(MESSAGE_ID)
		Return lSettings

	End Function

	#End Region

	#Region " Public Methods "

	Public Sub Save()

		Settings.SystemSetting.SetObject(Of LicensingSettings)(SETTINGS_ID, Me)
		Settings.SystemSetting.SetStringValue(MESSAGE_ID, Me.NotifyMessage)

	End Sub

	#End Region

End Class

End Namespace
