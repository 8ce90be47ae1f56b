' Status record with display fields; unlike the node types it does not inherit ProcessNodeUIO, and
' InUse is nullable.
Namespace Process

  Public NotInheritable Class ProcessStatusUIO

    Public Property Id As Integer?

    Public Property CustomId As String

    Public Property Icon As String

    Public Property Name As String

    Public Property Description As String

    Public Property InUse As Boolean?

  End Class

End Namespace
