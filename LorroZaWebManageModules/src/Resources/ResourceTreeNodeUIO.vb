' Resource tree node that defaults to a folder, with a folder icon, role "folder" and an empty
' child list, so any other node kind must overwrite these.
Namespace Resources
    Public NotInheritable Class ResourceTreeNodeUIO
        Public Sub New()
            Icon = "folder.png"
            Nodes = New ResourceTreeNodeCollectionUIO()
            Role = "folder"
        End Sub

        Public Property Icon As String
        Public Property Id As Guid?
        Public Property ParentId As Guid?
        Public Property Name As String
        ''' <summary>
        ''' HasNodes is set apart from Nodes, so it can be True while Nodes is still empty.
        ''' </summary>
        Public Property HasNodes As Boolean
        Public Property Nodes() As ResourceTreeNodeCollectionUIO
        Public Property Expanded As Boolean
        Public Property Role As String
    End Class

    Public NotInheritable Class ResourceTreeNodeCollectionUIO
        Inherits List(Of ResourceTreeNodeUIO)
    End Class
End Namespace
