' Restricts a license to named hosts. When the license lists any, the server's host name must be
' among them, or a license error carrying that name is raised. An empty list allows every host.
Imports Sydatra.Core.Licensing
Imports LorroZa.Core

Namespace Licensing

    ''' <summary>
    ''' Validates that the correct host name has been applied.
    ''' </summary>
    Friend NotInheritable Class HostNameValidator : Inherits ComplianceValidator

        Friend Sub New()
            MyBase.New(Integer.MinValue)
        End Sub

        Protected Overrides Sub Assert(lic As License)
            If lic.Product.Hosts.Any Then
                Dim name As String = ServerInfo.GetHostName()

                If Not lic.Product.Hosts.Contains(name) Then
                    Throw New LicenseException(My.Resources.LICENSE_INVALID_HOST, name)
                End If
            End If
        End Sub

    End Class

End Namespace
