' Plain data holders for audit records: an entry with its ID, time and user, the content stored
' for one audit ID, and a history that pairs a count with a list of entries.
Namespace Rules

    Public NotInheritable Class AuditContentUIO
        Public Property AuditId As Long

        Public Property Content As String

    End Class

    Public NotInheritable Class AuditEntryUIO
        Public Property AuditId As Long

        Public Property AuditDate As DateTime

        Public Property UserName As String

    End Class

    Public NotInheritable Class AuditEntryCollectionUIO
        Inherits System.Collections.Generic.List(Of AuditEntryUIO)

    End Class

    Public NotInheritable Class AuditHistoryUIO

        ''' <summary>
        ''' Set separately from Items; nothing here keeps it equal to Items.Count.
        ''' </summary>
        Public Property Count As Integer

        Public Property Items As AuditEntryListUIO

    End Class

    Public NotInheritable Class AuditEntryListUIO
        Inherits System.Collections.Generic.List(Of AuditEntryUIO)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal items As System.Collections.Generic.IEnumerable(Of AuditEntryUIO))
            MyBase.New(items)
        End Sub

    End Class

End Namespace
