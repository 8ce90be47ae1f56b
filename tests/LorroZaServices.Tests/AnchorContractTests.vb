Imports System.Runtime.Serialization
Imports LorroZa.Services.Queries

Public Class AnchorContractTests

    ''' <summary>The anchor's schema, as metadata export writes it, names its entity and document types apart.</summary>
    <Fact>
    Public Sub AnAnchorsEntityAndDocumentTypesExportAsTwoContracts()
        Dim exporter As New XsdDataContractExporter()
        exporter.Export(GetType(AnchorDTO))

        Assert.NotEqual(exporter.GetSchemaTypeName(GetType(EntityTypeDTO)), exporter.GetSchemaTypeName(GetType(DocumentTypeDTO)))
    End Sub

End Class
