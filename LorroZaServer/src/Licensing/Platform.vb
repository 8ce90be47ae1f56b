Imports Sydatra.Core.Licensing
Imports Sydatra.Services.Licensing
Imports LorroZa.Core.Security
Imports LorroZa.Core
Imports LorroZa.Services.Security

Namespace Licensing

    ''' <summary>
    ''' Provides access to platform licensing.
    ''' </summary>
    Friend NotInheritable Class Platform : Inherits Product

        Friend Shared ReadOnly PRODUCT_ID As Guid = Application.ProductID

        ''' <summary>
        ''' Creates a new Platform instance.
        ''' </summary>
        Friend Sub New()
            ' Product ID and name come from Application. The third argument is Integer.MinValue.
            MyBase.New(Application.ProductID, Application.GetProductName(), Integer.MinValue)
        End Sub

        ''' <summary>
        ''' Gets the Platform instance.
        ''' </summary>
        Friend Shared Function GetProduct() As Product
            ' Returns the instance registered under Application.ProductID, not a newly constructed
            ' Platform.
            Return ProductRegistry.GetProduct(Application.ProductID)
        End Function

        ''' <summary>
        ''' Gets the licensed properties for this product.
        ''' </summary>
        Friend Shared Function GetLicense() As License
            Return ProductRegistry.GetLicense(PRODUCT_ID, False)
        End Function

        Overrides Function GetProperties() As LicensePropertyCollection
            ' Base properties come first, then the user licence counts and licensed modules are
            ' appended.
            Dim props As LicensePropertyCollection = MyBase.GetProperties

            props.Add("User Licenses", "Full", GetProperty(UserLicenseType.Full), "The number of full user licenses allocated.")
            props.Add("User Licenses", "Read-Only", GetProperty(UserLicenseType.ReadOnly), "The number of read-only user licenses allocated.")

            '	Only display modules that are actually licensed.
            Dim jobsModule As Nullable(Of Boolean) = License?.Product.Properties("jobs-module")?.BooleanValue
            ' Nothing counts as False here (no licence, or no "jobs-module" property). So the Jobs
            ' line appears only for an explicit True.
            If jobsModule Then
                props.Add("Modules", "Jobs", "Licensed", "Indicates whether the Jobs module has been licensed.")
            End If
            Return props
        End Function

        ''' <summary>
        ''' Gets the licensed property value for a specific user license type.
        ''' </summary>
        Private Shared Function GetProperty(ByVal type As UserLicenseType) As String
            Dim userCount As Long = MaxUserValidator.GetLicensedUsers(type)

            ' With 12 licensed users this shows "12 (unlimited)"; with a maximum of 20 it shows
            ' "12 of 20".
            If MaxUserValidator.HasUnlimitedUsers(type) Then
                Return String.Format("{0} (unlimited)", userCount)
            Else
                Return String.Format("{0} of {1}", userCount, MaxUserValidator.GetMaxUsers(type))
            End If
        End Function

    End Class

End Namespace
