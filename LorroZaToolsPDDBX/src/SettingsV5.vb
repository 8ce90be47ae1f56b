Imports System.Data.SqlClient
Imports System.Runtime.Serialization

Imports Sydatra.Core.Internals
Imports Sydatra.Logging

Imports LorroZa.Core.Settings

''' <summary>
''' This upgrade action is responsible for coverting some older (v5-class) settings
''' into new settings that work with v6.0+ of PDX. 
''' </summary>
''' <remarks>
''' Unfortunately, this comes late in the game, and some of these setting changes
''' should have been covered in previous actions. 
''' The change in the web.ui.framework.theme setting should have been coverted in the 
''' 2.1/2.2 actions (a change in the patcher logic will mean that we must support 2.2 
''' DBX upgrades, and this fix will be in place, etc.).
''' The styles continue to evolve. This DBX action will ensure that enough data migration
''' occurs so that the various UX (User eXperience) teams can "fix" the remaining bits. 
''' </remarks>
Friend NotInheritable Class SettingsV5
  Implements IDbxAction

  Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of SettingsV5)()
  ''' <summary>
  ''' This namespace must match the stored XML, or existing framework theme values will not
  ''' deserialize.
  ''' </summary>
  Private Const CoreNamespace As String = "http://schemas.garvira.com/v5.2/Core"

  Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute

    'Convert web.ui.framework.theme to web.ui.login.theme

    Dim legacy = LoadFrameworkTheme(dal)
    ' If no framework theme is stored, the login theme setting is left as it is.
    If legacy IsNot Nothing Then
      ' Unqualified, this resolves to the imported settings type, not the nested
      ' FrameworkTheme.LoginTheme, which is only used for reading.
      Dim theme As New LoginTheme

      'copy old values
      theme.BackgroundColor = legacy.Login.BackgroundColor
      theme.BackgroundImage = legacy.Login.BackgroundImage
      theme.TextColor = legacy.Login.TextColor

      ' This is an UPDATE only. If no web.ui.login.theme row exists, nothing is written.
      SaveLoginTheme(dal, theme)
    End If

  End Sub


#Region " Deserializer "

  ''' <summary>
  ''' Returns Nothing when the row is missing, null or whitespace. If several rows are read, the
  ''' last non-empty one wins.
  ''' </summary>
  Private Function LoadFrameworkTheme(dal As DAL) As FrameworkTheme
    Dim sql As String = <![CDATA[
SELECT [CurrentValue]
FROM [dbo].[System_Setting]
WHERE [SettingID] = 'web.ui.framework.theme';
]]>.Value.Trim()

    Dim setting As FrameworkTheme = Nothing

    Using cn As SqlConnection = dal.CreateConnection()
      cn.Open()

      Using cmd As SqlCommand = dal.CreateCommand(cn, sql)
        Using rd As SqlDataReader = cmd.ExecuteReader()
          While rd.Read()
            If rd.IsDBNull(0) Then Continue While

            Dim xml As String = rd.GetString(0)

            If Not String.IsNullOrWhiteSpace(xml) Then
              setting = ContractSerializer.FromXML(Of FrameworkTheme)(xml)
            End If

          End While
        End Using
      End Using

      cn.Close()
    End Using

    Return setting
  End Function

#End Region

#Region " Serializer "

  Private Sub SaveLoginTheme(dal As DAL, obj As LoginTheme)
    Dim sql As String = <![CDATA[
UPDATE [dbo].[System_Setting]
SET [CurrentValue] = @xml
WHERE [SettingID] = 'web.ui.login.theme';
]]>.Value.Trim()

    Dim xml = ContractSerializer.ToXML(obj)
    Using cn As SqlConnection = dal.CreateConnection()
      cn.Open()

      dal.ExecuteNonQuery(cn, sql,
                          New SqlParameter("@xml", xml)
                          )

      cn.Close()
    End Using
  End Sub

#End Region

#Region " Deserializable Types "

#Disable Warning BC42105
#Disable Warning BC42106

  ''' <summary>
  ''' These types exist only to read the stored XML. Their contract names, namespace and member
  ''' order follow its layout.
  ''' </summary>
  <DataContract(Namespace:=CoreNamespace, Name:=NameOf(FrameworkTheme))>
  Public NotInheritable Class FrameworkTheme

    <DataMember(Order:=1)>
    Public Property Login As New LoginTheme

    <DataMember(Order:=2)>
    Public Property UI As New UITheme

    <DataContract(Namespace:=CoreNamespace)>
    Public NotInheritable Class LoginTheme

      <DataMember(Order:=1)>
      Public Property BackgroundColor As String = "#FFFFFF"

      <DataMember(Order:=2)>
      Public Property BackgroundImage As String

      <DataMember(Order:=3)>
      Public Property TextColor As String = "#000000"

    End Class

    <DataContract(Namespace:=CoreNamespace)>
    Public NotInheritable Class UITheme

      <DataMember(Order:=1)>
      Public Property BackgroundColor As String = "#007ACC"

      <DataMember(Order:=2)>
      Public Property TextColor As String = "#FFFFFF"

    End Class

  End Class

#Enable Warning BC42105
#Enable Warning BC42106

#End Region

End Class
