' Contract for objects exposing an identifier plus persist and delete operations.
Namespace Entities

    Public Interface IPersistableObject

        ReadOnly Property ObjectID As Object

        Sub Persist()

        Sub Delete()

    End Interface

End Namespace
