Namespace Internals
''' <summary>
''' Audit Event
''' </summary>
Public Enum AuditEvent
    ''' <summary>Insert.</summary>
    Insert = 1

    ''' <summary>Update.</summary>
    Update = 2

    ''' <summary>Delete.</summary>
    [Delete] = 3
End Enum
End Namespace
