' Checks the platform license against the number of users of each license type, and answers
' whether another user of a given type may be added. Assert, run through the ComplianceValidator
' base, compares the licensed full and read-only user counts with the limits from the license. It
' throws a LicenseException when a count exceeds its limit. The shared helpers read the same named
' properties from the current platform license, and fall back to the defaults when a property or
' the license is absent.
Imports LorroZa.Services.Security
Imports Sydatra.Core
Imports Sydatra.Core.Licensing

Namespace Licensing
    ''' <summary>
    ''' Ensures that the number of configured users doesn't exceed the maximum.
    ''' </summary>
    Friend NotInheritable Class MaxUserValidator
        Inherits ComplianceValidator

        ''' <summary>
        ''' These limits apply when the license gives no value for a type: one full user and no
        ''' read-only users.
        ''' </summary>
        Private Shared ReadOnly DefaultMax As New Dictionary(Of UserLicenseType, Integer) From {
            {UserLicenseType.Full, 1},
            {UserLicenseType.ReadOnly, 0}
        }

        Private Shared ReadOnly PropertyNames As New Dictionary(Of UserLicenseType, String) From {
            {UserLicenseType.Full, "max-users"},
            {UserLicenseType.ReadOnly, "max-users-read-only"}
        }

        Friend Sub New()
            MyBase.New(0)
        End Sub

        Protected Overrides Sub Assert(ByVal lic As License)
            If lic.Product.ID <> Platform.PRODUCT_ID Then Return
            Assert(lic, UserLicenseType.Full)
            Assert(lic, UserLicenseType.ReadOnly)
        End Sub

        Private Overloads Sub Assert(ByVal lic As License, ByVal type As UserLicenseType)
            ' An expired license keeps the defaults, and an unlimited property skips the check.
            ' For example, a valid license with max-users of 5 and 6 full users throws, while 5
            ' users pass.
            Dim Max As Integer = DefaultMax(type)

            If Not lic.IsExpired Then
                Dim PropName As String = PropertyNames(type)
                Dim Prop As License.Property = lic.Product.Properties(PropName)

                If Prop IsNot Nothing Then
                    If Prop.IsUnlimited Then Return
                    Max = If(Prop.IntegerValue, Max)
                End If
            End If

            Dim Licensed As Long = GetLicensedUsers(type)

            If Licensed > Max Then
                If type = UserLicenseType.ReadOnly Then
                    Throw New LicenseException(My.Resources.LICENSE_EXCEEDED_MAX_USERS_READONLY, Licensed, Max)
                Else
                    Throw New LicenseException(My.Resources.LICENSE_EXCEEDED_MAX_USERS_FULL, Licensed, Max)
                End If
            End If
        End Sub

        Friend Shared Function CanAdd(ByVal type As UserLicenseType) As Boolean

            ' Adding is allowed only while the count is strictly below the maximum. With no
            ' license and one full user already counted, CanAdd(Full) is False, since 1 is not
            ' below the default of 1.
            If type = UserLicenseType.None Then Return True
            If HasUnlimitedUsers(type) Then Return True
            Return (GetLicensedUsers(type) < GetMaxUsers(type))
        End Function

        Friend Shared Function GetLicenseType() As UserLicenseType
            ' Full is preferred over read-only, and None means neither type has room.
            If CanAdd(UserLicenseType.Full) Then Return UserLicenseType.Full
            If CanAdd(UserLicenseType.ReadOnly) Then Return UserLicenseType.ReadOnly
            Return UserLicenseType.None
        End Function

        Friend Shared Function GetLicensedUsers(ByVal type As UserLicenseType) As Long
            Using New CoreSession()
                Using New CoreTransaction()
                    Return Core.Security.User.GetLicensedUserCount(type)
                End Using
            End Using
        End Function

        Friend Shared Function GetMaxUsers(ByVal type As UserLicenseType) As Integer
            Return If(GetProperty(PropertyNames(type))?.IntegerValue, DefaultMax(type))
        End Function

        Friend Shared Function HasUnlimitedUsers(ByVal type As UserLicenseType) As Boolean
            Return If(GetProperty(PropertyNames(type))?.IsUnlimited, False)
        End Function

        Private Shared Function GetProperty(ByVal id As String) As License.Property
            Return Platform.GetLicense()?.Product.Properties(id)
        End Function
    End Class
End Namespace
