' Maintenance-mode settings, made up of an optional start time, a message and a set of user ids,
' are stored as XML in one application setting. Load and Save read and write them whole.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Internals

<DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core")>
Public NotInheritable Class MaintenanceSettings

    Private Const SETTING_ID As String = "maintenance.mode.settings"

    Sub New()
        Users = New UserIDs()
    End Sub

    <DataMember(Order:=1)>
    Public Property StartAt As Date?

    <DataMember(Order:=2)>
    Public Property Message As String

    <DataMember(Order:=3)>
    Public Property Users As UserIDs

    ''' <summary>
    ''' A HashSet, so a user id added twice is kept once; each id serializes as an ID element.
    ''' </summary>
    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.2/Core", ItemName:="ID")>
    Public NotInheritable Class UserIDs

        Inherits HashSet(Of Integer)

    End Class

    Public Shared Function Load() As MaintenanceSettings

        Dim str As String = AppSetting.GetStringValue(SETTING_ID)
        If String.IsNullOrWhiteSpace(str) Then Return New MaintenanceSettings

        Return ContractSerializer.ToObject(Of MaintenanceSettings)(str)

    End Function

    Public Sub Save()

        AppSetting.SetStringValue(SETTING_ID, ContractSerializer.ToXML(Me, False))

    End Sub

End Class
