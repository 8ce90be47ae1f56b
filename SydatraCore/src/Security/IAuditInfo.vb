Namespace Security
''' <summary>
''' An entity that records who created and last changed it, and when; the audit listeners fill it in.
''' </summary>
Public Interface IAuditInfo

    Property CreatedBy As String

    Property CreatedDate As Date?

    Property ChangedBy As String

    Property ChangedDate As Date?

End Interface
End Namespace
