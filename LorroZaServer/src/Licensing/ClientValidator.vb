' Checks that the license's client ID matches the one stored in the database, which is read inside
' its own data session. A missing stored ID and a mismatch raise different license errors. It
' passes Integer.MinValue to the base constructor, as the host and instance validators do.
Imports Sydatra.Core.Licensing
Imports Sydatra.Data
Imports LorroZa.Core

Namespace Licensing

    ''' <summary>
    ''' Validates that the correct client ID has been applied.
    ''' </summary>
    Friend NotInheritable Class ClientValidator : Inherits ComplianceValidator

        Friend Sub New()
            MyBase.New(Integer.MinValue)
        End Sub

        Protected Overrides Sub Assert(lic As License)
            Dim id As String = GetClientID()

            If String.IsNullOrWhiteSpace(id) Then
                Throw New LicenseException(My.Resources.LICENSE_KEY_NOT_APPLIED)
            ElseIf Not String.Equals(lic.Client.ID, id, StringComparison.OrdinalIgnoreCase) Then
                Throw New LicenseException(My.Resources.LICENSE_INVALID_CLIENT_ID)
            End If
        End Sub

        Private Shared Function GetClientID() As String
            Using New DataSession
                Return Elixir.ElixirData.GetClientID
            End Using
        End Function

    End Class

End Namespace
