''' <summary>
''' An upgrade action: code that an object's task runs by its class name (see DbxObject).
''' </summary>
Friend Interface IDbxAction

    ''' <param name="dal">The data access layer of the target database.</param>
    ''' <param name="name">The name of the object whose task runs the action.</param>
    Sub Execute(dal As DAL, name As String)

End Interface
