Imports System.Text
Imports System.Threading
Imports Sydatra
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Data.SqlMapping
Imports Sydatra.Messaging.Notifications
Imports NHibernate
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports LorroZa.Core.Facets
Imports LorroZa.Services.Events

Namespace Events

    ''' <summary>
    ''' Domain type that represents an Event recorded for an Entity.
    ''' </summary>
    Public Class EntityEvent
        Inherits PersistableBase(Of EntityEvent, Guid)

#Region "Properties"

        ''' <summary>
        ''' Gets or sets the numeric index of the Event of the parent Entity.
        ''' </summary>
        Public Overridable Property EventIndex As Integer

        ''' <summary>
        ''' Gets or sets a reference to the parent Entity.
        ''' </summary>
        Public Overridable Property EntityID As Integer

        ''' <summary>
        ''' Gets or sets the name of the Category of the Event.
        ''' </summary>
        Public Overridable Property Category As String

        ''' <summary>
        ''' Gets or sets the name of the Action of the Event.
        ''' </summary>
        Public Overridable Property Action As String

        ''' <summary>
        ''' Gets or sets the message associated with the Event.
        ''' </summary>
        Public Overridable Property Message As String

        ''' <summary>
        ''' Gets or sets the duration, in seconds, of the previous Event.
        ''' </summary>
        Public Overridable Property Duration As Long?

        ''' <summary>
        ''' Gets or sets the total duration, in seconds, of all previous Events.
        ''' </summary>
        Public Overridable Property DurationTotal As Long?

        ''' <summary>
        ''' Gets or sets the name of the Identity that created the Event.
        ''' </summary>
        Public Overridable Property CreatedBy As String

        ''' <summary>
        ''' Gets or sets the date the Event was created.
        ''' </summary>
        Public Overridable Property CreatedDate As Date

        ''' <summary>
        ''' Gets or sets the date of the first Event.
        ''' </summary>
        Public Overridable Property InitialDate As Date

        ''' <summary>
        ''' Gets or sets a flag indicating whether is the first Event.
        ''' </summary>
        Public Overridable Property IsFirst As Boolean

        ''' <summary>
        ''' Gets or sets a flag indicating whether is the last Event.
        ''' </summary>
        Public Overridable Property IsLast As Boolean

        ''' <summary>
        ''' Locks maps an EntityID to the object used to serialize its events, and Refs counts the
        ''' callers currently holding or waiting on it. Both are guarded by SyncLock Locks, and both
        ''' entries are removed when the count drops to zero, so the maps only hold entities with
        ''' events in progress.
        ''' </summary>
        Protected Shared ReadOnly Refs As New Dictionary(Of Integer, Integer)
        Protected Shared ReadOnly Locks As New Dictionary(Of Integer, Object)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="EntityEvent"/> class.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="EntityEvent"/> class.
        ''' </summary>
        ''' <param name="entityID">The ID of the Entity.</param>
        ''' <param name="category">The name of the Event Category.</param>
        ''' <param name="action">The name of the Action.</param>
        ''' <param name="message">The message.</param>
        Protected Sub New(entityID As Integer, category As String, action As String, message As String)

            Me.EntityID = entityID
            Me.Category = category
            Me.Action = action
            Me.Message = message

            ' CreatedDate is local time, and Update measures durations from it.
            CreatedBy = Sydatra.Core.Security.CurrentUser.GetName()
            CreatedDate = DateTime.Now

        End Sub

#End Region

#Region "Create-EntityEvent"

        ''' <summary>
        ''' Creates and returns a new Event for an Entity.
        ''' </summary>
        ''' <param name="entityID">The ID of the parent Entity.</param>
        ''' <param name="category">The name of the Event Category.</param>
        ''' <param name="action">The name of the Action.</param>
        ''' <param name="message">The message.</param>
        Public Shared Function Create(entityID As Integer, category As String, action As String, message As String) As EntityEvent

            ' Construction records the creator and time but does not assign EventIndex or the
            ' first/last flags. Update does that inside the lock.
            Dim ev = New EntityEvent(entityID, category, action, message)

            Try

                ' Serializes Update and Persist per EntityID, so two events for one entity cannot
                ' read the same previous event and take the same EventIndex. The maps are Shared,
                ' so this only covers callers in this process.
                SyncLock ev.GetLock()

                    ' Must run before Persist, since it fills EventIndex, InitialDate and the
                    ' flags from the previous event.
                    ev.Update()

                    ev.Persist()

                End SyncLock

            Finally
                ' Every GetLock needs exactly one ReleaseLock, including when Update or Persist
                ' throws, or the count never reaches zero.
                ev.ReleaseLock()
            End Try

            Return ev

        End Function

        ''' <summary>
        ''' Creates and returns a new 'Created Entity' Event for an Entity.
        ''' </summary>
        Public Shared Function CreateEntity(entityID As Integer, message As String) As EntityEvent
            Return Create(entityID, "Entity", "Created Entity", message)
        End Function

#End Region

#Region "Purge"

        Public Shared Sub Purge(ent As Core.EntityBase)
            ' Nothing or an Id of 0 (not yet saved) means there are no events to purge, so no
            ' query is run.
            If ent Is Nothing OrElse ent.Id = 0 Then Exit Sub
            GetQuery("EntityEvent.Purge").SetInt32("id", ent.Id).Execute()
        End Sub

#End Region

#Region "ctl-QueryEvents"

        ''' <summary>
        ''' Queries a list of Events matching certain criteria.
        ''' </summary>
        ''' <param name="entityID">The ID of the parent Entity.</param>
        ''' <param name="category">The optional Event Category to fetch.</param>
        ''' <param name="minDate">The optional date to start fetching Events.</param>
        ''' <param name="maxDate">The optional date to stop fetching Events.</param>
        Public Shared Function QueryJSON(entityID As Integer, category As String, minDate As Date?, maxDate As Date?) As String
            ' An empty history comes back as "[]".
            Return FormatJSON(ConvertEvents(QueryXML(entityID, category, minDate, maxDate)))
        End Function

        Public Shared Function QueryXML(entityID As Integer, category As String, minDate As Date?, maxDate As Date?) As XElement

            Dim xml As XElement
            Dim results As String

            ' The database function returns the whole history as one XML string. Null category and
            ' dates are passed through as parameters.
            With CurrentSession.CreateSQLQuery("SELECT [dbo].[GetEntityEvents](:ent, :cat, :min, :max);", False)
                .SetInt32("ent", entityID)
                .SetString("cat", category)
                .SetParameter(Of Date?)("min", minDate)
                .SetParameter(Of Date?)("max", maxDate)
                results = .Result(Of String)()
            End With

            ' A null or blank result becomes an empty <events> root, so callers always get an
            ' element.
            If String.IsNullOrWhiteSpace(results) Then
                xml = New XElement(XName.Get("events"))
            Else
                xml = XElement.Parse(results)
            End If

            Return xml

        End Function

#End Region

#Region "ation-CreateEvent"

        ''' <summary>
        ''' Returns the shared lock object for this EntityID and adds one to its reference count,
        ''' creating both on first use.
        ''' </summary>
        Protected Overridable Function GetLock() As Object

            Dim lock As Object = Nothing

            SyncLock Locks

                If Not Locks.TryGetValue(Me.EntityID, lock) Then
                    lock = New Object()
                    Locks(Me.EntityID) = lock
                    Refs(Me.EntityID) = 1
                Else
                    Refs(Me.EntityID) += 1
                End If

            End SyncLock

            Return lock

        End Function

        Protected Overridable Sub ReleaseLock()

            SyncLock Locks

                ' For example, with two holders the count is 2. The first release leaves 1, and
                ' the second removes both entries, so the next GetLock creates a fresh object.
                Dim refCount As Integer = Refs(Me.EntityID) - 1

                If refCount > 0 Then
                    Refs(Me.EntityID) = refCount
                Else
                    Locks.Remove(Me.EntityID)
                    Refs.Remove(Me.EntityID)
                End If

            End SyncLock

        End Sub

        ''' <summary>
        ''' Links this event to the latest stored one. For example, if the previous event was
        ''' created at 10:00:00 with InitialDate 09:00:00 and this one at 10:05:30, the previous
        ''' event gets Duration 330 and DurationTotal 3930.
        ''' </summary>
        Protected Overridable Sub Update()

            Dim pevent = LoadPreviousEvent()

            ' With no earlier event, this is event 1 and starts its own timeline.
            If pevent Is Nothing Then
                Me.EventIndex = 1
                Me.InitialDate = Me.CreatedDate
                Me.IsFirst = True
                Me.IsLast = True
            Else
                Me.EventIndex = pevent.EventIndex + 1
                Me.InitialDate = pevent.InitialDate
                Me.IsLast = True

                ' Duration belongs to the earlier event and measures the time until the next one.
                ' CLng rounds to the nearest whole second, with ties going to even.
                pevent.Duration = CLng(Me.CreatedDate.Subtract(pevent.CreatedDate).TotalSeconds())
                pevent.DurationTotal = CLng(Me.CreatedDate.Subtract(pevent.InitialDate).TotalSeconds())

                ' Only the newest event keeps IsLast.
                If (pevent.IsLast) Then pevent.IsLast = False

            End If

        End Sub

        ''' <summary>
        ''' Update treats a Nothing result as meaning there is no earlier event.
        ''' </summary>
        Private Function LoadPreviousEvent() As EntityEvent

            Return GetQuery("EntityEvent.LoadPrevious") _
                .SetInt32("id", Me.EntityID) _
                .First(Of EntityEvent)()

        End Function

#Region "xfm-ConvertEvents"

        ''' <summary>
        ''' Each &lt;event&gt; child becomes one JSON object, in document order. Other child
        ''' elements are ignored, and "process" is only added when the event has one.
        ''' </summary>
        Private Shared Function ConvertEvents(xroot As XElement) As JToken

            Dim jroot As New JArray()

            For Each xevent In xroot.Elements(XName.Get("event"))

                Dim jevent As New JObject()
                jevent.Add(New JProperty("category", xevent.Elements(XName.Get("category")).GetString()))
                jevent.Add(New JProperty("action", xevent.Elements(XName.Get("action")).GetString()))
                jevent.Add(New JProperty("message", xevent.Elements(XName.Get("message")).GetString()))
                jevent.Add(New JProperty("createdBy", xevent.Elements(XName.Get("createdBy")).GetString()))
                jevent.Add(New JProperty("createdDate", xevent.Elements(XName.Get("createdDate")).GetString()))
                jevent.Add(New JProperty("duration", ConvertDuration(xevent.Elements(XName.Get("duration")))))
                If xevent.Elements(XName.Get("process")).Any() Then
                    jevent.Add(New JProperty("process", ConvertProcess(xevent.Elements(XName.Get("process")))))
                End If

                jroot.Add(jevent)

            Next

            Return jroot

        End Function

        Private Shared Function ConvertDuration(src As IEnumerable(Of XElement)) As JObject

            Dim dur As New JObject()
            dur.Add(New JProperty("seconds", src.Elements(XName.Get("seconds")).GetLong()))
            dur.Add(New JProperty("hours", src.Elements(XName.Get("hours")).GetDecimal()))
            dur.Add(New JProperty("days", src.Elements(XName.Get("days")).GetDecimal()))
            dur.Add(New JProperty("totalSeconds", src.Elements(XName.Get("totalSeconds")).GetLong()))
            dur.Add(New JProperty("totalHours", src.Elements(XName.Get("totalHours")).GetDecimal()))
            dur.Add(New JProperty("totalDays", src.Elements(XName.Get("totalDays")).GetDecimal()))
            Return dur

        End Function

        Private Shared Function ConvertProcess(src As IEnumerable(Of XElement)) As JObject

            Dim process As New JObject()
            process.Add(New JProperty("keyIcon", src.Elements(XName.Get("keyIcon")).GetString()))
            process.Add(New JProperty("keyName", src.Elements(XName.Get("keyName")).GetString()))
            process.Add(New JProperty("stageIcon", src.Elements(XName.Get("stageIcon")).GetString()))
            process.Add(New JProperty("stageName", src.Elements(XName.Get("stageName")).GetString()))
            process.Add(New JProperty("statusIcon", src.Elements(XName.Get("statusIcon")).GetString()))
            process.Add(New JProperty("statusName", src.Elements(XName.Get("statusName")).GetString()))
            ' decisionName is optional in the output, so consumers must not expect it on every
            ' process.
            If src.Elements(XName.Get("decisionName")).Any() Then
                process.Add(New JProperty("decisionName", src.Elements(XName.Get("decisionName")).GetString()))
            End If
            process.Add(New JProperty("duration", ConvertDuration(src.Elements(XName.Get("duration")))))
            Return process

        End Function

        ''' <summary>
        ''' Writes indented JSON using one tab per nesting level.
        ''' </summary>
        Private Shared Function FormatJSON(token As JToken) As String

            Using sw As New IO.StringWriter

                Using writer = New JsonTextWriter(sw)
                    writer.Formatting = Newtonsoft.Json.Formatting.Indented
                    writer.Indentation = 1
                    writer.IndentChar = Chr(9)
                    token.WriteTo(writer)
                End Using

                Return sw.ToString()
            End Using

        End Function

#End Region

#End Region

    End Class

End Namespace
