Imports Sydatra.Core.Licensing
Imports Sydatra.Data
Imports Sydatra.Logging
Imports LorroZa.Core.Licensing

Namespace Licensing

    ''' <summary>
    ''' Manages the registration of platform licenses.
    ''' </summary>
    Public NotInheritable Class LicenseManager

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of LicenseManager)()

        ''' <summary>
        ''' Creates a new LicenseManager instance.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes platform licensing.
        ''' </summary>
        Public Shared Sub InitLicensing()
            RegisterLicenses()
        End Sub

        ''' <summary>
        ''' Registers each licensed product.
        ''' </summary>
        Private Shared Sub RegisterLicenses()
            ' The cleanup and every product registration share this one data session.
            Using New DataSession
                ' ToList copies the rows first, so deleting items does not change the sequence
                ' being enumerated.
                For Each item As LicenseData In LicenseData.List.ToList
                    ' Stored licences for products no longer in the registry are deleted before
                    ' the current products register.
                    If Not ProductRegistry.Contains(item.ProductID) Then item.Delete()
                Next

                For Each product As Product In ProductRegistry.GetProducts
                    RegisterLicense(product)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Registers a product license.
        ''' </summary>
        Private Shared Sub RegisterLicense(ByVal product As Product)
            Dim info As LicenseData = LicenseData.Load(product.ID)

            '   Create license entry if it doesn't exist.
            If info Is Nothing Then
                ' A product with no stored entry gets an empty, persisted one and no licence on
                ' this pass.
                info = New LicenseData With {.ProductID = product.ID, .ProductName = product.Name}
                info.Clear()
                info.Persist()
                Return
            End If

            '   Update product name (constant may have changed due to version).
            info.ProductName = product.Name

            '   Get the stored license content.
            Dim content As String = info.GetStringContent

            '   Clear license if previously licensed, but no longer is.
            If String.IsNullOrWhiteSpace(content) Then
                ' Blank content leaves the entry cleared and the product without a licence.
                info.Clear()
                Return
            End If

            '   Create license object from content and apply it.
            Try
                ' Parse and apply failures are caught. One bad licence leaves only that product
                ' unlicensed, and the remaining products still register.
                Dim lic As License = License.Create(content)
                product.ApplyLicense(lic)

                If Log.IsDebugEnabled Then
                    Log.DebugFormat("Registered {0} license.", lic.Product.Name)
                End If

            Catch ex As Exception
                If Log.IsDebugEnabled Then
                    Log.WarnFormat(ex, "Failed to register {0} license.", info.ProductName)
                End If
            End Try
        End Sub

    End Class

End Namespace
