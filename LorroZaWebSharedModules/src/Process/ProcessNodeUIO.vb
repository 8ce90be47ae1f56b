' Base class for ProcessDecisionUIO, ProcessKeyUIO and ProcessStageUIO; its Id and ParentId are
' nullable and may be unset.
Namespace Process

  Public Class ProcessNodeUIO

    Public Property Id As Integer?

    Public Property ParentId As Integer?

    Public Property ProcessId As Integer

    Public Property CustomId As String

    Public Property Icon As String

    Public Property Name As String

    Public Property Type As String

    Public Property Description As String

    Public Property HasChildren As Boolean

  End Class

End Namespace
