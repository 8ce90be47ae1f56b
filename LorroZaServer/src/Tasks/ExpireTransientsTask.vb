' Every 15 minutes, deletes transient canvas states older than the minutes set in
' core.query.transient.age. Each run opens its own data session and executes the named query
' TransientState.Expire with the transient type and a cutoff time.
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports Sydatra.Logging

Namespace Tasks

Friend NotInheritable Class ExpireTransientsTask

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ExpireTransientsTask)()

    Private Sub New()
    End Sub

    Friend Shared Sub Start()
        Dim period As New TimeSpan(0, 15, 0)
        TaskManager.StartTimer(AddressOf ExpireTransients, Nothing, period)
        If Log.IsDebugEnabled Then Log.Debug("Task started.")
    End Sub

    Private Shared Sub ExpireTransients(state As Object)
        If Log.IsDebugEnabled Then Log.Debug("ExpireTransients invoked.")

        Using New DataSession
            Dim min As Integer = Core.Settings.SystemSetting.GetIntegerValue("core.query.transient.age")
            ' Zero or a negative value turns expiry off for this run; a value of 30 gives a cutoff
            ' of now minus 30 minutes.
            If min <= 0 Then Return

            If Log.IsDebugEnabled Then Log.DebugFormat("Deleting transients older than {0} minutes.", min)
            Dim age As New TimeSpan(0, min, 0)
            Dim max As DateTime = DateTime.Now.Subtract(age)

            Dim q = CurrentSession.GetQuery("TransientState.Expire")
            q.SetInt32("type", Core.Canvas.CanvasStateType.Transient)
            q.SetTimestamp("date", max)
            q.Execute()
        End Using
    End Sub

End Class

End Namespace
