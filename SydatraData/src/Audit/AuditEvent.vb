Namespace Audit

    ''' <summary>
    '''   Audit Events
    ''' </summary>
    Public Enum AuditEvent

        ''' <summary>
        ''' Explicit values start at 1, so the default value 0 matches no member.
        ''' </summary>
        Insert = 1

        Update = 2

        Delete = 3

    End Enum

End Namespace
