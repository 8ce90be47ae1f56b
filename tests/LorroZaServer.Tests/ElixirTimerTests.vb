Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Sydatra.Core.Security
Imports LorroZa.Core.Elixir
Imports LorroZa.Core.Events
Imports LorroZa.Services.Events
Imports LorroZa.Services.Licensing
Imports LorroZa.Services.Statistics

''' <summary>
''' The licence update timer and the statistics push, each run as its timer calls it, against the licence
''' server's stand-in (which refuses every request) that the settings point at. An installation reaches the server
''' once its licence key (client and instance IDs, which grant nothing) is applied; the platform stays unlicensed.
''' </summary>
Public Class ElixirTimerTests
    Implements IDisposable

    Private ReadOnly Url As String
    Private ReadOnly Refusing As LicenseServer.LicenseServer

    Public Sub New()
        Server.Init()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Url = String.Format("http://127.0.0.1:{0}/site/plugins/elixir/v1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        listener.Stop()
        Refusing = New LicenseServer.LicenseServer(Url)
        Using CurrentUser.AsUser("admin")
            Assert.False(New LicensingServiceClient().SetLicenseKey(ElixirLicenseKey.Encode("client-29", "instance-29")).HasError)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Refusing.Dispose()
        ' No key again, as the other tests expect.
        Using New DataSession
            LorroZa.Core.Settings.SystemSetting.SetStringValue("licensing.client-id", Nothing)
            LorroZa.Core.Settings.SystemSetting.SetStringValue("licensing.instance-id", Nothing)
        End Using
    End Sub

    ''' <summary>Calls the timer's callback on its one instance, as the system user that the server starts the timers as.</summary>
    Private Shared Sub RunTimer(task As Type, callback As String)
        Dim instance = task.GetField("Task", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Using CurrentUser.AsSystem()
            task.GetMethod(callback, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(instance, {Nothing})
        End Using
    End Sub

    Private Shared Function RecentStatisticsError() As EventLogEntry
        Using New DataSession
            Return EventLog.GetRecentEvent("Statistics", EventLevel.Error)
        End Using
    End Function

    <Fact>
    Public Sub TheLicenceTimersRefusedIssueIsRecordedAsItsRecentEvent()
        Using CurrentUser.AsUser("admin")
            Dim settings = New LicensingServiceClient().LoadSettings().Data
            settings.ServerURL = Url
            Assert.False(New LicensingServiceClient().SaveSettings(settings).HasError)

            RunTimer(GetType(LorroZa.Server.Services.Licensing.LicensingTimerTask), "LicensingTask")

            ' The platform has no licence, so the timer asks for licences at once, and the server refuses.
            Dim recent = New LicensingServiceClient().GetRecentEvent().Data
            Assert.False(recent.Success)
            Assert.Equal(Url & "/issue", recent.URL)
            Assert.StartsWith("Issue failed:", recent.Message)
            Assert.Contains("403", recent.Message)
        End Using
    End Sub

    <Fact>
    Public Sub TheStatisticsPushIsSkippedWhileDisabledAndItsRefusalRecordedWhenEnabled()
        Dim task = GetType(LorroZa.Server.Services.Statistics.StatisticsTimerTask)
        Using CurrentUser.AsUser("admin")
            Dim settings As New StatisticsSettingsDTO With {.Enabled = False, .ServerURL = Url, .Interval = 1440}
            Assert.False(New StatisticsServiceClient().SaveSettings(settings).HasError)
            Dim before = RecentStatisticsError()?.Id

            RunTimer(task, "StatisticsTask")
            Assert.Equal(before, RecentStatisticsError()?.Id)

            settings.Enabled = True
            Assert.False(New StatisticsServiceClient().SaveSettings(settings).HasError)
            RunTimer(task, "StatisticsTask")

            Dim refusal = RecentStatisticsError()
            Assert.NotEqual(before, refusal.Id)
            Assert.Equal(Url & "/statistics", refusal.URL)
            Assert.Contains("403", refusal.Message)
        End Using
    End Sub

End Class
