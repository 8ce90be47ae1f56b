' Tree of process nodes, where each node holds its children in a list that the constructor
' creates, so a new node's Nodes starts empty rather than Nothing.
Namespace Process
    Public NotInheritable Class ProcessTreeNodeUIO
        Public Sub New()
            Nodes = New ProcessTreeNodeCollectionUIO()
        End Sub

        Public Property ID As Integer
        Public Property ParentID As Integer?
        Public Property Icon As String
        Public Property Name As String
        Public Property Type As String
        Public Property Nodes() As ProcessTreeNodeCollectionUIO
    End Class

    ''' <summary>
    ''' A named list type that adds no members to List(Of ProcessTreeNodeUIO).
    ''' </summary>
    Public NotInheritable Class ProcessTreeNodeCollectionUIO
        Inherits List(Of ProcessTreeNodeUIO)
    End Class
End Namespace
