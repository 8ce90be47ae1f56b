' Named list of strings, used by ProcessDecisionUIO for tags added and removed.
Namespace Process

  Public Class StringCollectionUIO

    Inherits List(Of String)

  End Class
End Namespace
