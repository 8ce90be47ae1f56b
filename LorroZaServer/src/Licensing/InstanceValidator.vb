' Checks that the license's instance ID matches the one stored in the database, which is read
' inside a data session. That session is disposed as soon as the value is returned. An empty or
' whitespace stored ID means no key was applied, which is reported separately from a mismatch.
Imports Sydatra.Core.Licensing
Imports Sydatra.Data
Imports LorroZa.Core

Namespace Licensing

    ''' <summary>
    ''' Validates that the correct instance ID has been applied.
    ''' </summary>
    Friend NotInheritable Class InstanceValidator : Inherits ComplianceValidator

        Friend Sub New()
            MyBase.New(Integer.MinValue)
        End Sub

        Protected Overrides Sub Assert(lic As License)
            Dim id As String = GetInstanceID()

            If String.IsNullOrWhiteSpace(id) Then
                Throw New LicenseException(My.Resources.LICENSE_KEY_NOT_APPLIED)
            ElseIf Not String.Equals(lic.Instance.ID, id, StringComparison.OrdinalIgnoreCase) Then
                Throw New LicenseException(My.Resources.LICENSE_INVALID_INSTANCE_ID)
            End If
        End Sub

        Private Shared Function GetInstanceID() As String
            Using New DataSession
                Return Elixir.ElixirData.GetInstanceID
            End Using
        End Function

    End Class

End Namespace
