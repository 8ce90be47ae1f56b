Imports Sydatra.Data.Criteria
Imports Sydatra.Data.Entities
Imports Sydatra.Data.SqlMapping
Imports LorroZa.Services.Events

Namespace Events

    ''' <summary>
    ''' Domain type that represents an application Event.
    ''' </summary>
    Public Class EventLogEntry
        Inherits PersistableBase(Of EventLogEntry, Int64)

#Region "Properties"

        ''' <summary>
        ''' Gets or sets the date the Event was created.
        ''' </summary>
        Public Overridable Property EventDate As DateTime

        ''' <summary>
        ''' Gets or sets the numeric severity level of the Event.
        ''' </summary>
        Public Overridable Property Level As Integer

        ''' <summary>
        ''' Gets or sets the name of the Event Category.
        ''' </summary>
        Public Overridable Property Category As String

        ''' <summary>
        ''' Gets or sets the message to be associated with the Event.
        ''' </summary>
        Public Overridable Property Message As String

        ''' <summary>
        ''' Gets or sets the detailed information for the Event.
        ''' </summary>
        Public Overridable Property Details As String

        ''' <summary>
        ''' Gets or sets the URL of the current request.
        ''' </summary>
        Public Overridable Property URL As String

        ''' <summary>
        ''' Gets or sets the 'User-Agent' value of the current request.
        ''' </summary>
        Public Overridable Property UserAgent As String

        ''' <summary>
        ''' Gets or sets the name of the Identity associated with the current TaskJob.
        ''' </summary>
        Public Overridable Property UserName As String

#End Region

    End Class

End Namespace
