' Keeps an entity's events as an add-only set. Each Add builds an EntityEvent owned by the
' collection's parent entity and stores it, and Delete always throws NotSupportedException.
#Region " Imports "

Imports Sydatra.Core.Internals

#End Region

Namespace Events

    Public NotInheritable Class EventCollection
        Inherits SetCollection(Of EntityBase, EntityEvent)

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(entity As EntityBase)
            MyBase.New(entity)
        End Sub

#End Region

#Region " Public Methods "

        Friend Function Add(type As EventType, desc As String, icon As String) As EntityEvent
            Dim ev As New EntityEvent(Parent, type, desc, icon)
            Items.Add(ev)
            Return ev
        End Function

        Friend Function Add(type As String, desc As String, icon As String) As EntityEvent
            ' Resolves the type name through EventType.Load before delegating to the typed
            ' overload.
            Return Add(EventType.Load(type), desc, icon)
        End Function

        Public Overrides Function Delete(item As EntityEvent) As Boolean
            Throw New NotSupportedException("Events cannot be deleted.")
        End Function

#End Region

    End Class

End Namespace
