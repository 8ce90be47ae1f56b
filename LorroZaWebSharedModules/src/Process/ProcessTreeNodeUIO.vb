' Recursive tree node keyed by a Guid; Nodes starts as an empty child collection, so children can
' be added directly.
Namespace Process

  Public Class ProcessTreeNodeUIO

    Public Property Id As Guid

    Public Property ObjectId As Integer

    Public Property ParentId As Integer?

    Public Property Icon As String

    Public Property Name As String

    Public Property Type As String

    Public Property Nodes As ProcessTreeNodeCollectionUIO = New ProcessTreeNodeCollectionUIO()

  End Class

End Namespace
