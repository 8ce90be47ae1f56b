Imports System.Runtime.Serialization
Imports System.Text
Imports Sydatra.Data
Imports Sydatra.Services.Collections
Imports Newtonsoft.Json
Imports LorroZa.Core.Statistics

Namespace Elixir

#Region " ElixirPluginData "

  <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ElixirPluginData

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the name of the plugin.
    ''' </summary>
    <DataMember()>
    Public Property Name As String

    ''' <summary>
    ''' Gets or sets the version number for the plugin.
    ''' </summary>
    <DataMember()>
    Public Property Version As String

#End Region

  End Class

#End Region

#Region " ElixirPluginCollection "

  <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Plugin")>
  Public NotInheritable Class ElixirPluginCollection
    Inherits List(Of ElixirPluginData)

#Region " Constructors "

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(items As IEnumerable(Of ElixirPluginData))
      MyBase.New(items)
    End Sub

#End Region

  End Class

#End Region

#Region " ElixirResult "

  <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ElixirResult

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the content of the result.
    ''' </summary>
    <DataMember()>
    Public Property Content As String

    ''' <summary>
    ''' Gets or sets the warnings for the result.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property Warnings As StringCollection

#End Region

#Region " Methods "

    ''' <summary>
    ''' Warnings is created on first use, so it stays Nothing when there are none and, with
    ''' EmitDefaultValue off, is left out of the contract. With no args the text is added verbatim,
    ''' so braces in it are not parsed by String.Format and cannot raise a FormatException.
    ''' </summary>
    Public Sub AddWarning(format As String, ParamArray args() As Object)
      If (Warnings Is Nothing) Then Warnings = New StringCollection()
      If (args Is Nothing OrElse args.Length = 0) Then
        Warnings.Add(format)
        Return
      End If
      Warnings.Add(String.Format(format, args))
    End Sub

    ''' <summary>
    ''' Produces Base64 of the UTF-8 JSON, broken into lines of 76 characters. Decode reverses these
    ''' steps.
    ''' </summary>
    Public Function Encode() As String
      Dim e As String = JsonConvert.SerializeObject(Me)
      Return Convert.ToBase64String(Encoding.UTF8.GetBytes(e), Base64FormattingOptions.InsertLineBreaks)
    End Function

    ''' <summary>
    ''' Convert.FromBase64String skips whitespace, so the line breaks written by Encode are
    ''' accepted. Input that is not Base64 throws a FormatException.
    ''' </summary>
    Public Shared Function Decode(encoded As String) As ElixirResult
      Dim e As Byte() = Convert.FromBase64String(encoded)
      Return JsonConvert.DeserializeObject(Of ElixirResult)(Encoding.UTF8.GetString(e))
    End Function

#End Region

  End Class

#End Region

#Region " ElixirStatistics "

  <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", Name:="ElixirStatistics")>
  Public NotInheritable Class ElixirStatistics

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the name of this application.
    ''' </summary>
    <DataMember()>
    Public Property ApplicationName As String

    ''' <summary>
    ''' Gets or sets the URL for this application.
    ''' </summary>
    <DataMember()>
    Public Property ApplicationURL As String

    ''' <summary>
    ''' Gets or sets the path to this application.
    ''' </summary>
    <DataMember()>
    Public Property ApplicationPath As String

    ''' <summary>
    ''' Gets or sets the current build number for the platform.
    ''' </summary>
    <DataMember()>
    Public Property PlatformVersion As String

    ''' <summary>
    ''' Gets or set the path to the repository.
    ''' </summary>
    <DataMember()>
    Public Property RepositoryPath As String

    ''' <summary>
    ''' Gets or sets the work folder.
    ''' </summary>
    <DataMember()>
    Public Property WorkDirectory As String

    ''' <summary>
    ''' Gets or sets the name of the host CPU.
    ''' </summary>
    <DataMember>
    Public Property ServerHostCPU As String

    ''' <summary>
    ''' Gets or sets the amount of installed host memory.
    ''' </summary>
    <DataMember>
    Public Property ServerHostMemory As UInt64

    ''' <summary>
    ''' Gets or sets the version of the server host.
    ''' </summary>
    <DataMember>
    Public Property ServerHostVersion As String

    ''' <summary>
    ''' Gets or sets the version of the database server.
    ''' </summary>
    <DataMember>
    Public Property SQLServerVersion As String

    ''' <summary>
    ''' Gets or sets the current number of full users.
    ''' </summary>
    <DataMember()>
    Public Property FullUserCount As Integer

    ''' <summary>
    ''' Gets or sets the current number of read-only users.
    ''' </summary>
    <DataMember()>
    Public Property ReadOnlyUserCount As Integer

    ''' <summary>
    ''' Gets a collection of user logins since the last update.
    ''' </summary>
    <DataMember()>
    Public Property Logins As ElixirLoginCollection

    ''' <summary>
    ''' Gets a collection of plug-ins that are loaded on the server.
    ''' </summary>
    <DataMember()>
    Public Property Plugins As ElixirPluginCollection

#End Region

#Region " Methods "

    ''' <summary>
    ''' All lookups run inside one DataSession, which is disposed before the result is returned.
    ''' GetUserLogins reads settings, so settings must not be Nothing.
    ''' </summary>
    Public Shared Function Create(settings As StatisticsSettings) As ElixirStatistics
      Dim result As New ElixirStatistics

      Using New DataSession()

        result.ApplicationName = Application.Name
        result.ApplicationURL = Application.URL
        result.ApplicationPath = Application.Path
        result.PlatformVersion = Application.GetVersion.ToString()
        ' When no file repository loads, RepositoryPath is left Nothing instead of throwing.
        result.RepositoryPath = Files.FileRepository.Load()?.RootPath
        result.WorkDirectory = LorroZa.Core.Settings.SystemSetting.GetWorkDirectory()

        result.ServerHostCPU = ServerInfo.GetHostCPU()
        result.ServerHostMemory = ServerInfo.GetHostPhysicalMemory()
        result.ServerHostVersion = ServerInfo.GetHostVersion()
        result.SQLServerVersion = ServerInfo.GetSQLServerVersion()

        result.FullUserCount = GetUserCount(LorroZa.Services.Security.UserLicenseType.Full)
        result.ReadOnlyUserCount = GetUserCount(LorroZa.Services.Security.UserLicenseType.ReadOnly)
        result.Logins = GetUserLogins(settings)
        result.Plugins = GetPlugins()

      End Using

      Return result

    End Function

    Private Shared Function GetPlugins() As ElixirPluginCollection

      ' IDs listed here are excluded, with case ignored. For example, "BuiltIn" matches "builtin".
      ' Add further IDs to dp to hide more plug-ins.
      Dim dp As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      Dim result As New ElixirPluginCollection

      dp.Add("builtin") ' Ignore built-in plug-ins.

      For Each p As Sydatra.Core.Plugins.IPlugin In Sydatra.Core.Plugins.PluginRegistry.GetPlugins().Where(Function(obj) dp.Contains(obj.CustomID) = False)
        Dim dataItem As New ElixirPluginData With {.Name = p.Name, .Version = p.Version.ToString()}
        result.Add(dataItem)
      Next

      Return result

    End Function

    Private Shared Function GetUserCount(type As LorroZa.Services.Security.UserLicenseType) As Integer
      Return CInt(Security.User.GetLicensedUserCount(type))
    End Function

    Private Shared Function GetUserLogins(settings As StatisticsSettings) As ElixirLoginCollection

      ' Anonymize only switches to a different named query. Both queries must accept the "since"
      ' parameter.
      Dim query As String = If(settings.Anonymize, "ElixirStatistics.GetLogins.Anonymized", "ElixirStatistics.GetLogins")
      ' With no previous update, logins from the last 48 hours of local time are sent. A run at
      ' 10:00 on Wednesday reads from 10:00 on Monday.
      Dim since As Date = If(settings.LastUpdate.HasValue, settings.LastUpdate.Value, Date.Now.Subtract(TimeSpan.FromHours(48)))

      ' Uses CurrentSession, so this must run within the DataSession opened by Create.
      Return New ElixirLoginCollection(CurrentSession.GetQuery(query).SetTimestamp("since", since).TransList(Of ElixirLoginData)())

    End Function

#End Region

  End Class

#End Region

End Namespace
