''' <summary>
''' Cache regions.
''' </summary>
Public Enum CacheRegion
    ShortTerm
    MediumTerm
    LongTerm
End Enum

''' <summary>
''' Database Error.
''' </summary>
Public Enum DatabaseError
    ''' <summary>
    ''' Unknown is zero, the default value of an unset DatabaseError.
    ''' </summary>
    Unknown
    DatabaseNotFound
    ProcedureNotFound
    ForeignKeyViolation
    UniqueConstraintViolation
    DuplicateObjectName
End Enum
