Imports Sydatra.Services.Licensing

Namespace Licensing

    ''' <summary>
    ''' A licensed product of the program. Each concrete subclass in an assembly marked with
    ''' <see cref="LicenseAssemblyAttribute"/> is registered once in <see cref="ProductRegistry"/>,
    ''' and holds the licence applied to it, if any.
    ''' </summary>
    Public MustInherit Class Product

        ''' <summary>
        ''' Raised with the product's ID whenever its licence is applied or cleared.
        ''' </summary>
        Public Shared Event LicenseUpdated(productID As Guid)

        Public ReadOnly Property ID As Guid
        Public ReadOnly Property Name As String
        ''' <summary>
        ''' The place of the product in <see cref="ProductRegistry.GetProducts"/>.
        ''' </summary>
        Public ReadOnly Property Order As Integer
        ''' <summary>
        ''' The licence applied to the product; Nothing while it is unlicensed.
        ''' </summary>
        Public ReadOnly Property License As License

        Protected Sub New(id As Guid, name As String, order As Integer)
            Me.ID = id
            Me.Name = name
            Me.Order = order
        End Sub

        ''' <summary>
        ''' Applies a licence issued for this product.
        ''' </summary>
        ''' <exception cref="LicenseException">The licence is for another product.</exception>
        Public Sub ApplyLicense(lic As License)
            If lic.Product.ID <> ID Then Throw New LicenseException("The {0} license does not apply to {1}.", lic.Product.Name, Name)
            _License = lic
            RaiseEvent LicenseUpdated(ID)
        End Sub

        ''' <summary>
        ''' Removes the product's licence. Returns False when it had none.
        ''' </summary>
        Public Function ClearLicense() As Boolean
            If _License Is Nothing Then Return False
            _License = Nothing
            RaiseEvent LicenseUpdated(ID)
            Return True
        End Function

        ''' <summary>
        ''' The state of the product's licence: Missing without one, Expired past its expiration,
        ''' Invalid when a <see cref="ComplianceValidator"/> refuses it, else Active.
        ''' </summary>
        Public Function GetStatus() As Status
            Dim lic As License = _License
            If lic Is Nothing Then Return New Status(LicenseStatus.Missing, "License not found.")
            If lic.IsExpired Then Return New Status(LicenseStatus.Expired, "License has expired.")
            Try
                ComplianceValidator.Validate(lic)
            Catch ex As Exception
                Return New Status(LicenseStatus.Invalid, ex.Message)
            End Try
            Return New Status(LicenseStatus.Active, Nothing)
        End Function

        ''' <summary>
        ''' Gets the licensed properties of the product for display.
        ''' </summary>
        Public Overridable Function GetProperties() As LicensePropertyCollection
            Dim props As New LicensePropertyCollection()
            Dim lic As License = _License
            props.Add("License", "Product", Name)
            props.Add("License", "Status", GetStatus().Code.ToString())
            If lic IsNot Nothing Then
                props.Add("License", "Issued", lic.Issued.ToString("d"))
                props.Add("License", "Expiration", If(lic.Expiration?.ToString("d"), "Never"))
                For Each prop As License.Property In lic.Product.Properties
                    props.Add("Properties", prop.Name, prop.Value)
                Next
            End If
            Return props
        End Function

        ''' <summary>
        ''' The state of a product's licence, with the reason when it is not active.
        ''' </summary>
        Public NotInheritable Class Status

            Public ReadOnly Property Code As LicenseStatus
            Public ReadOnly Property Message As String

            Friend Sub New(code As LicenseStatus, message As String)
                Me.Code = code
                Me.Message = message
            End Sub

        End Class

    End Class

End Namespace
