' Plain containers: a list of entity type models, each holding integer targets, and integer
' document types.
Namespace Views
    Public Class AnchorInfo
        Public Property EntityTypes As New List(Of AnchorTargetModel)
        Public Property DocumentTypes As New List(Of Integer)
    End Class

    Public Class AnchorTargetModel
        Public Property Targets As New List(Of Integer)
    End Class
End Namespace
