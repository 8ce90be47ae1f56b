Imports Sydatra.Core.Tasks
Imports Sydatra.Logging
Imports LorroZa.Core.Statistics
Imports LorroZa.Core.Elixir
Imports LorroZa.Core.Licensing
Imports LorroZa.Core.Events
Imports Sydatra.Data
Imports Sydatra.Core.Security

Namespace Services.Statistics

  Partial Friend NotInheritable Class StatisticsTimerTask

#Region "Class Variables"

    Private Shared ReadOnly Task As StatisticsTimerTask = New StatisticsTimerTask()
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of StatisticsTimerTask)()

#End Region

#Region "Instance Variables"

    Private Context As ITimerCallbackContext 'shared across callbacks (to change period).

#End Region

#Region "Constructors"

    Private Sub New()
      MyBase.new()
    End Sub

#End Region

#Region "Methods"

    'starts a new timer with a default period
    Friend Shared Sub Start()
      Dim delay As System.TimeSpan = New TimeSpan(0, 0, 30)
      Dim period As System.TimeSpan = Task.GetPeriod()
      Task.Context = TaskManager.StartTimer(AddressOf Task.StatisticsTask, Nothing, delay, period)
      If Log.IsDebugEnabled Then Log.Debug("Task started!")
    End Sub

    'changes the period of an already running timer
    Friend Shared Sub Update()
      Dim context As ITimerCallbackContext = Task.Context
      If (context IsNot Nothing) Then
        context.Change(Task.GetPeriod())
      End If
    End Sub

    'timer callback
    Private Sub StatisticsTask(ByVal state As Object)
      Me.PushStatistics()
    End Sub

    'data callback
    Private Sub PushStatistics()
      Try
        Using New DataSession()
          Dim client As ElixirClient = Me.CreateClient()
          If (client IsNot Nothing) Then
            Me.PushStatistics(client)
          End If
        End Using
      Catch ex As Exception
        Log.Error("Statistics task failed.", ex)
      End Try
    End Sub

    'calls the server
    Private Sub PushStatistics(ByVal client As ElixirClient)
      If Log.IsDebugEnabled Then Log.Debug("Calling Statistics ...")
      Dim result As ElixirResult = Nothing
      If Not client.TryHttpPost(ElixirAction.Statistics, result) Then
        If Log.IsDebugEnabled Then Log.DebugFormat("{0}", result.Content)
        Return
      End If
      'log warnings:
      If Log.IsDebugEnabled Then
        DirectCast(result.Warnings, List(Of String))?.ForEach(Sub(text) Log.WarnFormat("Statistics: {0}", text))
      End If
      'update last updated:
      Dim settings As StatisticsSettings = Me.GetSettings()
      settings.LastUpdate = DateTime.Now
      settings.Save()
      If Log.IsDebugEnabled Then Log.Debug("Statistics succeeded!")
    End Sub

    'creates a statistics client
    Private Function CreateClient() As ElixirClient
      'return nothing if settings are not enabled:
      Dim settings As StatisticsSettings = Me.GetSettings()
      If Not settings.Enabled Then
        If Log.IsDebugEnabled Then Log.Debug("Task not enabled!")
        Return Nothing
      End If
      'check if the environment has been released:
      If Me.IsReleased() Then
        If Log.IsDebugEnabled Then Log.Debug("Environment has been released!")
        Return Nothing
      End If
      'return nothing if client ID or instance ID is invalid
      Dim data As ElixirData = ElixirData.Create()
      If String.IsNullOrWhiteSpace(data.ClientID) Then
        If Log.IsDebugEnabled Then Log.Debug("Client ID not configured!")
        Return Nothing
      ElseIf String.IsNullOrWhiteSpace(data.InstanceID) Then
        If Log.IsDebugEnabled Then Log.Debug("Instance ID not configured!")
        Return Nothing
      End If
      'load and add statistics:
      data.Statistics = ElixirStatistics.Create(settings)
      Return New ElixirClient(settings.ServerURL, data, AddressOf Me.OnException)
    End Function

    'returns the time between each collection of statistics
    Private Function GetPeriod() As TimeSpan
      'return the number of minutes between each collection
      Dim val As System.TimeSpan = System.TimeSpan.FromMinutes(Me.GetSettings().Interval)
      If Log.IsDebugEnabled Then Log.DebugFormat("Period: {0}", val)
      Return val
    End Function

    'loads and returns the statistics settings
    Private Function GetSettings() As StatisticsSettings
      Using New DataSession()
        Return StatisticsSettings.Load()
      End Using
    End Function

    'checks if the system has been licensed for release
    Private Function IsReleased() As Boolean
      Return LicensingSettings.Load().Released
    End Function

    'callback that saves the exception to the events db
    Private Sub OnException(ByVal ex As Exception, ByVal message As String, ByVal url As String)
      Dim [event] As EventLogEntry = New EventLogEntry()
      [event].EventDate = DateTime.Now()
      [event].Level = LorroZa.Services.Events.EventLevel.Error
      [event].Category = "Statistics"
      [event].Message = message
      [event].Details = ex.ToString()
      [event].URL = url
      [event].UserName = CurrentUser.GetName()
      EventLog.AddEvent([event])
    End Sub

#End Region

  End Class

End Namespace
