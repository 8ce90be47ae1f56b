Namespace Services.EntityTypes

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum EntityTypeErr
        InvalidRelationship
        NotFound
        RelationshipInUse
    End Enum

End Namespace
