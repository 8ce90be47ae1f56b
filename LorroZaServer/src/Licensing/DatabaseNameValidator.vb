' Restricts a license to named databases. When the license lists any, the current database name
' must be among them, or a license error carrying that name is raised. An empty list allows every
' database.
Imports Sydatra.Core.Licensing
Imports LorroZa.Core

Namespace Licensing

    ''' <summary>
    ''' Validates that the correct database name has been applied.
    ''' </summary>
    Friend NotInheritable Class DatabaseNameValidator : Inherits ComplianceValidator

        Friend Sub New()
            MyBase.New(Integer.MinValue + 1)
        End Sub

        Protected Overrides Sub Assert(lic As License)
            If lic.Product.Databases.Any Then
                Dim name As String = Database.GetName

                If Not lic.Product.Databases.Contains(name) Then
                    Throw New LicenseException(My.Resources.LICENSE_INVALID_DATABASE, name)
                End If
            End If
        End Sub

    End Class

End Namespace
