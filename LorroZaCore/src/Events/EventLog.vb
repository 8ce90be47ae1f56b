' Static access point for the application event log. Writes save an EventLogEntry in a session and
' transaction of their own. Reads and purges go through the current session: one loads an entry by
' id, one finds the most recent entry for a category within a set of severity levels, and one
' deletes entries through a named query.
Imports Sydatra.Data
Imports Sydatra.Data.Criteria
Imports Sydatra.Logging
Imports Sydatra.Messaging.Notifications
Imports LorroZa.Services.Events

Namespace Events

    Public NotInheritable Class EventLog

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of EventLog)()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Any failure during save or commit is logged and rolled back, and the caller gets Nothing
        ''' instead of an exception.
        ''' </summary>
        Public Shared Function AddEvent(entry As EventLogEntry) As Long?
            Using sess = SessionManager.OpenSession()
                Try
                    sess.Transaction.Begin()
                    sess.Save(entry)
                    sess.Transaction.Commit()
                    Return entry.Id
                Catch ex As Exception
                    Log.Error("Failed to add event!", ex)
                    sess.Transaction.Rollback()
                    Return Nothing
                End Try
            End Using
        End Function

        Public Shared Function GetEvent(eventID As Long) As EventLogEntry
            Return EventLogEntry.Load(eventID)
        End Function

        Public Shared Function GetRecentEvent(category As String, ParamArray levels As EventLevel()) As EventLogEntry

            Dim ints = New HashSet(Of Integer)()

            If levels IsNot Nothing Then
                For Each lv In levels
                    ints.Add(lv)
                Next
            End If

            ' When no levels are passed, or the array is Nothing, every EventLevel value is used,
            ' so the query never gets an empty list; for example, GetRecentEvent("Mail") matches
            ' all levels. Repeated levels collapse in the HashSet.
            If ints.Count = 0 Then
                For Each lv As EventLevel In [Enum].GetValues(GetType(EventLevel))
                    ints.Add(CInt(lv))
                Next
            End If

            Return CurrentSession.GetQuery("EventLog.GetRecentEvent") _
                .SetString("category", category) _
                .SetParameterList("levels", ints) _
                .First(Of EventLogEntry)()

        End Function

        Public Shared Sub PurgeEvents(hours As Integer)

            ' The hour count is handed unchanged to the named query, which does the delete.
            CurrentSession.GetQuery("EventLog.PurgeEvents") _
                .SetInt32("hours", hours) _
                .Execute()

        End Sub

    End Class

End Namespace
