' Synchronizes stored license records with the products in the registry at startup. InitLicensing
' runs RegisterLicenses, which works in one session and transaction: it first deletes records
' whose product is no longer registered, then calls RegisterLicense for each registered product.
' RegisterLicense creates an empty record for a product that has none. For an existing record, it
' parses the stored XML and applies the license to the product.
Imports log4net
Imports Sydatra.Core
Imports Core = LorroZa.Core
Imports CoreLicensing = LorroZa.Core.Licensing
Imports SydatraLicensing = Sydatra.Core.Licensing

Friend NotInheritable Class LicenseManager
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(LicenseManager))

    Friend Shared Sub InitLicensing()
        RegisterLicenses()
    End Sub

    Private Shared Sub RegisterLicenses()
        Using New CoreSession()
            Using New CoreTransaction()
                ' The list is copied with ToList before the loop, so records can be deleted while
                ' the copy is iterated.
                For Each data As CoreLicensing.LicenseData In CoreLicensing.LicenseData.List().ToList()
                    If Not SydatraLicensing.ProductRegistry.Contains(data.ProductID) Then data.Delete()
                Next
                For Each prod As SydatraLicensing.Product In SydatraLicensing.ProductRegistry.GetProducts()
                    RegisterLicense(prod)
                Next
            End Using
        End Using
    End Sub

    Private Shared Sub RegisterLicense(ByVal product As SydatraLicensing.Product)
        Dim data As CoreLicensing.LicenseData = CoreLicensing.LicenseData.Load(product.ID)

        If data Is Nothing Then
            data = New CoreLicensing.LicenseData() With {.ProductID = product.ID, .ProductName = product.Name}
            data.Clear()
            data.Persist()
        Else
            data.ProductName = product.Name
            Dim xml As String = data.GetStringContent()

            ' A blank stored license is reset with Clear instead of being parsed. A parse or apply
            ' failure is caught and logged, so one bad license does not stop the remaining
            ' products from registering.
            If String.IsNullOrWhiteSpace(xml) Then
                data.Clear()
            Else
                Try
                    Dim doc As XDocument = XDocument.Parse(xml)
                    Dim lic As SydatraLicensing.License = New SydatraLicensing.License(doc)

                    product.ApplyLicense(lic)
                    If Log.IsDebugEnabled Then Log.Debug($"Registered {lic.Product.Name} license.")
                Catch ex As Exception
                    If Log.IsDebugEnabled Then Log.Warn($"Failed to register {data.ProductName} license.", ex)
                End Try
            End If
        End If
    End Sub
End Class
