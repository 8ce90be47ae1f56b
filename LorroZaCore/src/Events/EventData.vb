' Attaches typed string payloads to events. EventDataCollection.Add builds an EventData bound to
' the collection's parent event and stores it in the set, and it returns the new record to the
' caller. Neither a single record nor the collection allows deletion: both Delete overrides throw
' NotSupportedException.
#Region " Imports "

Imports Sydatra.Core.Internals

#End Region

Namespace Events

    <Auditable>
    Public Class EventData
        Inherits AuditInfoBase(Of EventData, Integer)

#Region " Properties "

        <Auditable("eventId")>
        Protected Overridable Property EntityEvent As EntityEvent

        <Auditable("eventData")>
        Protected Overridable Property Data As String

        <Auditable("eventDataType")>
        Protected Overridable Property DataType As EventDataType

#End Region

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Only reachable inside the assembly, and it sets all three audited fields at once.
        ''' EventDataCollection.Add is the path shown here.
        ''' </summary>
        Friend Sub New(ev As EntityEvent, type As EventDataType, eventData As String)
            MyBase.New()
            EntityEvent = ev
            Data = eventData
            DataType = type
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Records are permanent, so any attempt to remove one fails at once instead of being
        ''' ignored.
        ''' </summary>
        Public Overrides Sub Delete()
            Throw New NotSupportedException("Event data cannot be deleted.")
        End Sub

#End Region

    End Class

    Public NotInheritable Class EventDataCollection
        Inherits SetCollection(Of EntityEvent, EventData)

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(parent As EntityEvent)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Public Methods "

        Friend Function Add(type As EventDataType, data As String) As EventData
            ' Parent is the EntityEvent this collection was built with, so each record is tied to
            ' that event.
            Dim ed As New EventData(Parent, type, data)
            Items.Add(ed)
            Return ed
        End Function

        Public Overrides Function Delete(item As EventData) As Boolean
            Throw New NotSupportedException("Event data cannot be deleted.")
        End Function

#End Region

    End Class

End Namespace
