' Records licensing-related entries in the shared event log and reports whether the latest
' licensing outcome was a success. Each public Add method picks a level and passes to one of two
' private AddEvent overloads. Those overloads stamp the current time, the fixed category and the
' current user name, then hand the entry to EventLog.AddEvent. The exception overloads also store
' the exception text as details. GetRecentEvent reads back the newest entry in this category, and
' HasRecentSuccess builds on it.
Imports Sydatra.Core
Imports LorroZa.Core.Events
Imports LorroZa.Core.Events.Messaging
Imports LorroZa.Services.Events

Namespace Licensing

    Public NotInheritable Class LicensingEvent

        ''' <summary>
        ''' Every entry written here gets this category, and GetRecentEvent filters on it, so writes
        ''' and reads stay in step.
        ''' </summary>
        Private Const EVENT_CATEGORY As String = "Licensing"

        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Adds success.
        ''' </summary>
        Public Shared Sub AddSuccess(ByVal message As String, Optional url As String = Nothing)

            AddEvent(EventLevel.Success, message, url)

        End Sub

        ''' <summary>
        ''' Adds info.
        ''' </summary>
        Public Shared Sub AddInfo(ByVal message As String, Optional url As String = Nothing)

            AddEvent(EventLevel.Info, message, url)

        End Sub

        ''' <summary>
        ''' Adds warning.
        ''' </summary>
        Public Shared Sub AddWarning(ByVal message As String, Optional url As String = Nothing)

            AddEvent(EventLevel.Warning, message, url)

        End Sub

        ''' <summary>
        ''' Adds warning.
        ''' </summary>
        Public Shared Sub AddWarning(ByVal ex As Exception, ByVal message As String, Optional url As String = Nothing)

            AddEvent(ex, EventLevel.Warning, message, url)

        End Sub

        ''' <summary>
        ''' Adds error.
        ''' </summary>
        Public Shared Sub AddError(ByVal message As String, Optional url As String = Nothing)

            AddEvent(EventLevel.Error, message, url)

        End Sub

        ''' <summary>
        ''' Adds error.
        ''' </summary>
        Public Shared Sub AddError(ByVal ex As Exception, ByVal message As String, Optional url As String = Nothing)

            AddEvent(ex, EventLevel.Error, message, url)

        End Sub

        ''' <summary>
        ''' Gets the most recent Licensing event.
        ''' </summary>
        ''' <returns>The most recent Success or error Licensing event.</returns>
        Public Shared Function GetRecentEvent() As EventLogEntry

            ' Info and Warning entries are left out, so a later warning never hides an earlier
            ' success or error.
            Dim levels() As EventLevel = {EventLevel.Success, EventLevel.Error}
            Dim oEventLogEntry As EventLogEntry = EventLog.GetRecentEvent(EVENT_CATEGORY, levels)
            Return oEventLogEntry

        End Function

        Public Shared Function HasRecentSuccess() As Boolean

            Dim oEventLogEntry As EventLogEntry = GetRecentEvent()
            ' Having no Success or Error licensing entry at all counts as no success.
            If oEventLogEntry Is Nothing Then
                Return False
            Else
                ' For example, if an Error was logged after a Success, the newest filtered entry
                ' is the Error and this returns False.
                Return oEventLogEntry.Level = EventLevel.Success
            End If

        End Function

        Private Shared Sub AddEvent(ByVal level As EventLevel, ByVal message As String, Optional url As String = Nothing)

            Dim oEvent As New EventLogEntry
            oEvent.EventDate = Date.Now
            oEvent.Level = level
            oEvent.Category = EVENT_CATEGORY
            oEvent.Message = message
            ' Details stay empty because these levels carry no exception.
            oEvent.Details = Nothing
            oEvent.URL = url
            ' The user is read when the entry is written, not when it is later shown.
            oEvent.UserName = Sydatra.Core.Security.CurrentUser.GetName()
            EventLog.AddEvent(oEvent)

        End Sub

        Private Shared Sub AddEvent(ByVal ex As Exception, ByVal level As EventLevel, ByVal message As String, Optional url As String = Nothing)

            Dim oEvent As New EventLogEntry
            oEvent.EventDate = Date.Now
            oEvent.Level = level
            oEvent.Category = EVENT_CATEGORY
            oEvent.Message = message
            ' ex must not be Nothing, since ToString is called on it directly.
            oEvent.Details = ex.ToString
            oEvent.URL = url
            oEvent.UserName = Sydatra.Core.Security.CurrentUser.GetName()
            EventLog.AddEvent(oEvent)

        End Sub

    End Class

End Namespace
