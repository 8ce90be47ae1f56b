Namespace Internals
''' <summary>
''' Defines methods that can be implemented by objects so that we can persist, wake up, and delete them.
''' </summary>
Public Interface IPersistableObject

    ''' <summary>
    ''' Persists the object.
    ''' </summary>
    Sub Persist()

    ''' <summary>
    ''' Deletes the object.
    ''' </summary>
    Sub Delete()

    ''' <summary>
    ''' Gets the object's object Id.
    ''' </summary>
    ReadOnly Property ObjectId As Object

End Interface
End Namespace
