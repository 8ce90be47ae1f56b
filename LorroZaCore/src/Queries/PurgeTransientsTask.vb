' Schedules a recurring purge of aged transient state records. Start registers PurgeTransients on
' a 15-minute timer. Each run opens its own session and transaction, reads a time-to-live in
' minutes from an app setting, and bulk-deletes records of the queried type that are older than
' now minus that time. A setting of zero or less makes each run a no-op.
Imports Sydatra.Core
Imports Sydatra.Core.Tasks
Imports log4net
Imports NHibernate

Namespace Queries

  Public NotInheritable Class PurgeTransientsTask

#Region "Fields"

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(PurgeTransientsTask))

#End Region

#Region "Constructors"

    Private Sub New()
    End Sub

#End Region

#Region "Methods"

    Public Shared Sub Start()

      ' 15 × 60 × 1000 = 900,000 milliseconds.
      Dim periodMS As Integer = 15 * 60 * 1000 'every 15 minutes
      Dim period As New TimeSpan(0, 0, 0, 0, periodMS)

      TaskManager.StartTimer(AddressOf PurgeTransients, Nothing, period)

      If Log.IsDebugEnabled Then
        Log.Debug("PurgeTransientsTask started.")
      End If

    End Sub

    Private Shared Sub PurgeTransients(state As Object)

      'log invocation
      If Log.IsDebugEnabled Then
        Log.Debug("PurgeTransients invoked.")
      End If

      ' The session and transaction are scoped to this run and disposed when it ends.
      Using cs As CoreSession = New CoreSession
        Using tx As CoreTransaction = New CoreTransaction

          'query ttl
          Dim ttlMinutes As Integer = AppSetting.GetIntegerValue("core.query.transient.age")
          ' Zero or a negative setting disables purging without stopping the timer.
          If (ttlMinutes > 0) Then

            If Log.IsDebugEnabled Then
              Log.DebugFormat("Purging transients older than {0} minutes.", ttlMinutes)
            End If

            Dim ttl As New TimeSpan(0, 0, ttlMinutes, 0)

            ' Example: with ttlMinutes = 60 at 10:30 local time, records older than 09:30 are
            ' purged.
            Dim expDate As Date = Date.Now.Subtract(ttl)

            'purge transients
            Dim q1 As IQuery = CurrentSession.GetQuery("TransientState.Purge")
            ' The record type is fixed at 4 for this purge.
            q1.SetInt32("type", 4)
            q1.SetTimestamp("date", expDate)
            q1.ExecuteUpdate()

          End If

        End Using

      End Using

    End Sub

#End Region

  End Class

End Namespace
