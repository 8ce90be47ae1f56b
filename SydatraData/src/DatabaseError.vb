''' <summary>
'''   Database Errors
''' </summary>
Public Enum DatabaseError

    ''' <summary>
    ''' Zero is also the default value of any uninitialized DatabaseError variable.
    ''' </summary>
    Unknown = 0

    DatabaseNotFound = 1

    ProcedureNotFound = 2

    ForeignKeyViolation = 3

    UniqueConstraintViolation = 4

    DuplicateObjectName = 5

End Enum
