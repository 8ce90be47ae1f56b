Imports Sydatra.Core.Licensing
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Licensing
Imports LorroZa.Server.Licensing
Imports LorroZa.Services.Licensing

Namespace Services.Licensing

    ''' <summary>
    ''' The licences of the registered products: their status, their stored content and
    ''' properties, applying and clearing them.
    ''' </summary>
    Friend NotInheritable Class LicenseService
        Inherits ServiceHost(Of ILicenseService, LicenseService)
        Implements ILicenseService

        ''' <summary>
        ''' ApplyLicenses hands the request to ApplyLicensesTask.Run and returns the task descriptor
        ''' that it produces. The response therefore describes the task, not the outcome of applying
        ''' the licences.
        ''' </summary>
        <ServiceOperation()>
        Friend Function ApplyLicenses(req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements ILicenseService.ApplyLicenses
            Return New ServiceResponse(Of TaskDTO)(ApplyLicensesTask.Run(req))
        End Function

        <SessionOperation()>
        Friend Function ClearLicense(productID As Guid) As ServiceResponse Implements ILicenseService.ClearLicense
            ' GetProduct throws LicenseNotFound for an unknown ID, so nothing is cleared in that
            ' case. Otherwise both the product's licence and any stored licence data are cleared.
            Dim product As Product = GetProduct(productID)
            product.ClearLicense()
            ' Stored licence data may be absent, and the null-conditional call then skips clearing
            ' instead of failing as GetProduct would.
            LicenseData.Load(productID)?.Clear()
            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function GetLicense(productID As Guid) As ServiceResponse(Of LicenseDTO) Implements ILicenseService.GetLicense
            Dim product As Product = GetProduct(productID)
            ' When no data is stored, Content becomes Nothing while Properties are still read from
            ' the product.
            Dim data As LicenseData = LicenseData.Load(productID)
            Return New ServiceResponse(Of LicenseDTO)(New LicenseDTO With {
                .Content = data?.GetStringContent(),
                .Properties = product.GetProperties()})
        End Function

        <ServiceOperation()>
        Friend Function GetPlatformStatus() As ServiceResponse(Of LicenseStatusDTO) Implements ILicenseService.GetPlatformStatus
            ' The platform product goes through the same Convert mapping as every registered
            ' product in GetStatus.
            Return New ServiceResponse(Of LicenseStatusDTO)(Convert(Platform.GetProduct()))
        End Function

        <ServiceOperation()>
        Friend Function GetStatus() As ServiceResponse(Of LicenseStatusCollection) Implements ILicenseService.GetStatus
            Dim coll As New LicenseStatusCollection()
            ' One status entry is added per registered product, in the order ProductRegistry
            ' returns them.
            For Each product As Product In ProductRegistry.GetProducts()
                coll.Add(Convert(product))
            Next
            Return New ServiceResponse(Of LicenseStatusCollection)(coll)
        End Function

        ''' <summary>
        ''' Stores each product's current status with its licence data.
        ''' </summary>
        <SessionOperation()>
        Friend Function FlushStatus() As ServiceResponse Implements ILicenseService.FlushStatus
            For Each product As Product In ProductRegistry.GetProducts()
                Dim data As LicenseData = LicenseData.Load(product.ID)
                ' A product with no stored licence data is skipped, so it does not stop the
                ' remaining products from being flushed.
                If data Is Nothing Then Continue For
                Dim status As Product.Status = product.GetStatus()
                data.SetStatus(status.Code, status.Message)
            Next
            Return ServiceResponse.OK
        End Function

        Private Shared Function GetProduct(productID As Guid) As Product
            Dim product As Product = ProductRegistry.GetProduct(productID)
            If product Is Nothing Then Throw New ServiceException(ILicenseService.Error.LicenseNotFound, "License not found.")
            Return product
        End Function

        Private Shared Function Convert(product As Product) As LicenseStatusDTO
            ' IsValid is true only when the status code is LicenseStatus.Active. Every other code
            ' yields False, and the status message is passed through unchanged.
            Dim status As Product.Status = product.GetStatus()
            Return New LicenseStatusDTO With {
                .Product = product.Name,
                .IsValid = (status.Code = LicenseStatus.Active),
                .Message = status.Message}
        End Function

    End Class

End Namespace
