Imports System.Runtime.Serialization

Namespace Elixir

  ''' <summary>
  ''' What this installation tells the licence server about itself: the client ID and instance ID
  ''' applied with its licence key (kept as system settings), and the statistics when they are
  ''' sent.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", Name:="ElixirData")>
  Public NotInheritable Class ElixirData

    Private Const CLIENT_ID As String = "licensing.client-id"
    Private Const INSTANCE_ID As String = "licensing.instance-id"

    <DataMember(Order:=1)>
    Public Property ClientID As String

    <DataMember(Order:=2)>
    Public Property InstanceID As String

    <DataMember(Order:=3, EmitDefaultValue:=False)>
    Public Property Statistics As ElixirStatistics

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The data with the stored client and instance IDs.
    ''' </summary>
    Public Shared Function Create() As ElixirData
      Return New ElixirData With {.ClientID = GetClientID(), .InstanceID = GetInstanceID()}
    End Function

    Public Shared Function GetClientID() As String
      Return Settings.SystemSetting.GetStringValue(CLIENT_ID)
    End Function

    Public Shared Function GetInstanceID() As String
      Return Settings.SystemSetting.GetStringValue(INSTANCE_ID)
    End Function

    ''' <summary>
    ''' The key of the stored IDs; Nothing while either is blank.
    ''' </summary>
    Public Shared Function GetLicenseKey() As String
      Dim client = GetClientID(), instance = GetInstanceID()
      If String.IsNullOrWhiteSpace(client) OrElse String.IsNullOrWhiteSpace(instance) Then Return Nothing
      Return ElixirLicenseKey.Encode(client, instance)
    End Function

    ''' <summary>
    ''' Stores the IDs that the key holds; True when they differ from the stored ones. A key that
    ''' does not decode throws.
    ''' </summary>
    Public Shared Function SetLicenseKey(licenseKey As String) As Boolean
      Dim client As String = Nothing, instance As String = Nothing
      ElixirLicenseKey.Decode(licenseKey, client, instance)
      If String.Equals(client, GetClientID(), StringComparison.OrdinalIgnoreCase) AndAlso
         String.Equals(instance, GetInstanceID(), StringComparison.OrdinalIgnoreCase) Then Return False
      Settings.SystemSetting.SetStringValue(CLIENT_ID, client)
      Settings.SystemSetting.SetStringValue(INSTANCE_ID, instance)
      Return True
    End Function

  End Class

End Namespace
