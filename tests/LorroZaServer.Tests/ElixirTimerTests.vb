Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Sydatra.Core.Security
Imports LorroZa.Core.Events
Imports LorroZa.Services.Events
Imports LorroZa.Services.Licensing
Imports LorroZa.Services.Statistics

''' <summary>
''' The licence update timer and the statistics push, each run as its timer calls it, on the installation as it
''' stands: no licence key applied, so no client or instance ID. The settings point at the licence server's stand-in
''' (which refuses every request), so a call that reached it would be recorded as refused.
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
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Refusing.Dispose()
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
    Public Sub TheLicenceTimerRecordsThatNoLicenceKeyIsApplied()
        Using CurrentUser.AsUser("admin")
            Dim settings = New LicensingServiceClient().LoadSettings().Data
            settings.ServerURL = Url
            Assert.False(New LicensingServiceClient().SaveSettings(settings).HasError)
            Dim before = New LicensingServiceClient().GetRecentEvent().Data?.EventID

            RunTimer(GetType(LorroZa.Server.Services.Licensing.LicensingTimerTask), "LicensingTask")

            ' Without a client ID the timer asks the server nothing, and records why.
            Dim recent = New LicensingServiceClient().GetRecentEvent().Data
            Assert.NotEqual(before, recent.EventID)
            Assert.False(recent.Success)
            Assert.Equal("License key not applied.", recent.Message)
            Assert.Null(recent.URL)
        End Using
    End Sub

    <Fact>
    Public Sub TheStatisticsPushIsSkippedWhileDisabledAndForWantOfAClientID()
        Dim task = GetType(LorroZa.Server.Services.Statistics.StatisticsTimerTask)
        Using CurrentUser.AsUser("admin")
            Dim settings As New StatisticsSettingsDTO With {.Enabled = False, .ServerURL = Url, .Interval = 1440}
            Assert.False(New StatisticsServiceClient().SaveSettings(settings).HasError)
            Dim before = RecentStatisticsError()?.Id

            RunTimer(task, "StatisticsTask")
            Assert.Equal(before, RecentStatisticsError()?.Id)

            ' Enabled, the push still reaches no server (which would refuse it, recorded as a Statistics error).
            settings.Enabled = True
            Assert.False(New StatisticsServiceClient().SaveSettings(settings).HasError)
            RunTimer(task, "StatisticsTask")
            Assert.Equal(before, RecentStatisticsError()?.Id)
        End Using
    End Sub

End Class
