' Data contracts carrying a document ID with an optional element ID and form and type names, plus
' a list of them serialized with Canvas as each item name.
Imports System.Runtime.Serialization
Imports LorroZa.Services.Canvas.Elements

Namespace Canvas
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class CanvasReferenceDTO

        <DataMember()>
        Public Property DocumentID As Guid

        <DataMember()>
        Public Property ElementID As Guid?

        <DataMember()>
        Public Property FormType As String

        <DataMember()>
        Public Property FormName As String

        <DataMember()>
        Public Property Type As String

        ''' <summary>
        ''' Without DataMember these three IDs are not serialized by the data contract serializer,
        ''' so they stay local to the side that sets them.
        ''' </summary>
        Public Property DocumentTypeID As Integer?
        Public Property EntityTypeID As Integer?
        Public Property FolderID As Integer?
    End Class

    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Canvas")>
    Public NotInheritable Class CanvasReferenceCollection
        Inherits List(Of CanvasReferenceDTO)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of CanvasReferenceDTO))
            MyBase.New(items)
        End Sub
    End Class

End Namespace
