' Holds the login and UI colour theme as a data-contract object kept as XML text in one
' application setting. Load turns the stored text back into the object, and Save writes the whole
' object back, replacing the previous text.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Internals

<DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core")>
Public NotInheritable Class FrameworkTheme

    Private Const SETTING_ID As String = "web.ui.framework.theme"

    Sub New()
        Login = New LoginTheme
        UI = New UITheme
    End Sub

    <DataMember(Order:=1)>
    Public Property Login As LoginTheme

    <DataMember(Order:=2)>
    Public Property UI As UITheme

    Public Shared Function Load() As FrameworkTheme

        Dim str As String = AppSetting.GetStringValue(SETTING_ID)
        ' A blank setting yields the constructors' defaults: a white login background with black
        ' text, and a #007ACC UI background with white text.
        If String.IsNullOrWhiteSpace(str) Then Return New FrameworkTheme
        Return ContractSerializer.ToObject(Of FrameworkTheme)(str)

    End Function

    Public Sub Save()

        ' Goes through SetStringValue, so the cached entry is dropped and the next Load rereads
        ' the setting.
        AppSetting.SetStringValue(SETTING_ID, ContractSerializer.ToXML(Me, False))

    End Sub

    <DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core")>
    Public NotInheritable Class LoginTheme

        Sub New()
            BackgroundColor = "#FFFFFF"
            TextColor = "#000000"
        End Sub

        <DataMember(Order:=1)>
        Public Property BackgroundColor As String

        <DataMember(Order:=2)>
        Public Property BackgroundImage As String

        <DataMember(Order:=3)>
        Public Property TextColor As String

    End Class

    <DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core")>
    Public NotInheritable Class UITheme

        Sub New()
            BackgroundColor = "#007ACC"
            TextColor = "#FFFFFF"
        End Sub

        <DataMember(Order:=1)>
        Public Property BackgroundColor As String

        <DataMember(Order:=2)>
        Public Property TextColor As String

    End Class

End Class
