Namespace Entities

    ''' <summary>
    ''' A persistable entity with an identifier of type T.
    ''' </summary>
    Public Interface IPersistable(Of T)
        Inherits IPersistableObject

        ReadOnly Property Id As T

        Overloads Sub Persist()

        Overloads Sub Delete()

    End Interface

End Namespace
