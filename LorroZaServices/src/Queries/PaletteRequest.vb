Imports System.Runtime.Serialization

Namespace Queries
    ''' <summary>
    ''' Represent a request to the query system.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
    Public MustInherit Class PaletteRequest
        ''' <summary>
        ''' Gets or sets the ID of the template to query.
        ''' </summary>
        <DataMember()> _
        Public Property TemplateId As Integer

        ''' <summary>
        ''' Gets or sets the anchor used to generated the query.
        ''' </summary>
        <DataMember()> _
        Public Property Anchor As AnchorDTO
    End Class

    ''' <summary>
    ''' Template as exchanged with the query service. The False initializer only runs on
    ''' construction, but a deserialized instance missing the flag still reads False, as that is the
    ''' Boolean default.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
    Public NotInheritable Class TemplateDTO
        ''' <summary>
        ''' Gets or sets the ID of the template.
        ''' </summary>
        <DataMember()> _
        Public Property Id As Integer

        ''' <summary>
        ''' Gets or sets the name of the template.
        ''' </summary>
        <DataMember()> _
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets whether or not a template is document based.
        ''' </summary>
        <DataMember()> _
        Public Property IsDocumentBased As Boolean = False
    End Class

    ''' <summary>
    ''' Serialized as a list of "Template" items. Order is kept and duplicates are not removed.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Template")> _
    Public NotInheritable Class TemplatesDTO
        Inherits List(Of TemplateDTO)

        ''' <summary>
        ''' Kept explicit so the collection contract still has the parameterless constructor it
        ''' needs.
        ''' </summary>
        Public Sub New()
        End Sub

    End Class

End Namespace
