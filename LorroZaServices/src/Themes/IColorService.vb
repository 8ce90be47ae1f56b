' Manages custom colors keyed by String ID, which are added, loaded, saved, listed, deleted,
' exported and imported from a file path. Branding colors are loaded, saved, exported and imported
' as one collection.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts

Namespace Themes

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IColorService

      ''' <summary>
      ''' Values run 0 to 8 in order, so InvalidID is the default 0.
      ''' </summary>
      Enum [Error]
         InvalidID
         InvalidName
         InvalidCategory
         InvalidDescription
         ColorNotFound
         InvalidColorsFile
         InvalidExtension
         VersionNotSupported
         WorkDirectoryNotSet
      End Enum

      ''' <summary>
      ''' Returns no ID, unlike the Add operations in the other contracts that return Guid? or
      ''' Integer?, so loading the color later needs an ID the caller already holds.
      ''' </summary>
      <ServiceModel.OperationContract>
      Function AddCustomColor(color As CustomColorDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function DeleteCustomColors(colorIDs As StringCollection) As ServiceResponse

      <ServiceModel.OperationContract>
      Function GetCustomColors() As ServiceResponse(Of CustomColorCollection)

      <ServiceModel.OperationContract>
      Function LoadCustomColor(colorID As String) As ServiceResponse(Of CustomColorDTO)

      <ServiceModel.OperationContract>
      Function SaveCustomColor(color As CustomColorDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function ExportCustomColors() As ServiceResponse(Of ExportResponse)

      ''' <summary>
      ''' Both imports take a file path rather than content.
      ''' </summary>
      <ServiceModel.OperationContract>
      Function ImportCustomColors(filePath As String) As ServiceResponse

      <ServiceModel.OperationContract>
      Function LoadBrandingColors() As ServiceResponse(Of BrandingColorCollection)

      <ServiceModel.OperationContract>
      Function SaveBrandingColors(colors As BrandingColorCollection) As ServiceResponse

      <ServiceModel.OperationContract>
      Function ExportBrandingColors() As ServiceResponse(Of ExportResponse)

      <ServiceModel.OperationContract>
      Function ImportBrandingColors(filePath As String) As ServiceResponse

   End Interface

End Namespace
