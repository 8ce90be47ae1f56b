' WCF contract for licenses: applying imported licenses with a TaskDTO result, clearing or reading
' a license by product Guid, and reading or flushing status, each result wrapped in a
' ServiceResponse.
Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Namespace Licensing

  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface ILicenseService

    Enum [Error]
      ''' <summary>
      ''' Numbering starts at 1: InvalidLicense is 1, LicenseNotFound is 2, and no member is 0.
      ''' </summary>
      InvalidLicense = 1
      LicenseNotFound
    End Enum

    <OperationContract()>
    Function ApplyLicenses(req As ImportRequest) As ServiceResponse(Of TaskDTO)

    <OperationContract()>
    Function ClearLicense(productID As Guid) As ServiceResponse

    <OperationContract()>
    Function GetLicense(productID As Guid) As ServiceResponse(Of LicenseDTO)

    <OperationContract()>
    Function GetPlatformStatus() As ServiceResponse(Of LicenseStatusDTO)

    <OperationContract()>
    Function GetStatus() As ServiceResponse(Of LicenseStatusCollection)

    <OperationContract()>
    Function FlushStatus() As ServiceResponse

  End Interface
End Namespace
