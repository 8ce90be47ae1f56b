' Checks user counts against the seat limits of the application's license, separately for each
' license type. Each type maps to a license product property name and to a fallback limit, used
' when the license, the property or its integer value is missing. The shared helpers read the
' registered license to answer whether another user of a type may be added and which type a new
' user can get. The Assert override checks a given license and throws LicenseException when the
' counted users already exceed a limit.
Imports System.Collections.Generic

Imports Sydatra.Core.Licensing

Imports LorroZa.Services.Security

Namespace Security
    ''' <summary>
    ''' Represents the max user validator.
    ''' </summary>
    Public NotInheritable Class MaxUserValidator
        Inherits ComplianceValidator

        ''' <summary>
        ''' Fallback limits are one full user and no read-only users. Only these two types have
        ''' entries, and CanAdd returns for None before any lookup.
        ''' </summary>
        Private Shared ReadOnly DefaultMax As New _
            Dictionary(Of UserLicenseType, Integer) From
            {
                {UserLicenseType.FullPermissions, 1},
                {UserLicenseType.ReadOnly, 0}
            }

        Private Shared ReadOnly PropertyNames As New _
            Dictionary(Of UserLicenseType, String) From
            {
                {UserLicenseType.FullPermissions, "max-users"},
                {UserLicenseType.ReadOnly, "max-users-read-only"}
            }

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        Friend Sub New()
            MyBase.New(LicenseClass.Core)
        End Sub

        ''' <summary>
        ''' Determines whether or not another user with the specified
        ''' <paramref name="type"/> can be added.
        ''' </summary>
        Public Shared Function CanAdd(ByVal type As UserLicenseType) As Boolean
            ' None uses no seat, so it can always be added.
            If (type = UserLicenseType.None) Then Return (True)
            If (HasUnlimitedUsers(type)) Then Return (True)
            ' Strict less-than leaves room for one more user: with a limit of 5 and 5 users, the
            ' result is False.
            Return (GetLicensedUsers(type) < GetMaxUsers(type))
        End Function

        ''' <summary>
        ''' Gets the current license type based on the max users.
        ''' </summary>
        Public Shared Function GetLicenseType() As UserLicenseType
            ' Prefers full permissions, falls back to read-only, and gives None when both are
            ' full.
            If (CanAdd(UserLicenseType.FullPermissions)) Then Return (UserLicenseType.FullPermissions)
            If (CanAdd(UserLicenseType.ReadOnly)) Then Return (UserLicenseType.ReadOnly)
            Return (UserLicenseType.None)
        End Function

        ''' <summary>
        ''' Gets the total number of licensed users.
        ''' </summary>
        Public Shared Function GetLicensedUsers(ByVal type As UserLicenseType) As Long
            ' The count runs inside its own data session, which is disposed once the count
            ' returns.
            Using New Sydatra.Data.DataSession()
                Return User.GetLicensedUserCount(type)
            End Using
        End Function

        ''' <summary>
        ''' Gets the max users.
        ''' </summary>
        Public Shared Function GetMaxUsers(ByVal type As UserLicenseType) As Integer
            ' A missing license, property or integer value each fall back to DefaultMax, for
            ' example 1 for full permissions.
            Return (GetProperty(PropertyNames(type))?.IntegerValue).GetValueOrDefault(DefaultMax(type))
        End Function

        ''' <summary>
        ''' Determines whether or not unlimited users is allowed.
        ''' </summary>
        Public Shared Function HasUnlimitedUsers(ByVal type As UserLicenseType) As Boolean
            Return (GetProperty(PropertyNames(type))?.IsUnlimited).GetValueOrDefault(False)
        End Function

        Protected Overrides Sub Assert(ByVal lic As License)
            ' Licenses for other products are ignored.
            If (lic.Product.ID <> Application.ProductID) Then Return
            Assert(lic, UserLicenseType.FullPermissions)
            Assert(lic, UserLicenseType.ReadOnly)
        End Sub

        Private Overloads Sub Assert(ByVal lic As License, type As UserLicenseType)
            Dim max As Integer = DefaultMax(type)

            ' The properties of an expired license are ignored, so its limits drop to the
            ' defaults.
            If (Not lic.IsExpired) Then
                'determine the max users for this license.
                Dim propName As String = PropertyNames(type)
                Dim prop As License.Property = lic.Product.Properties(propName)
                If (prop IsNot Nothing) Then
                    ' Unlimited seats pass without counting users.
                    If (prop.IsUnlimited) Then Return

                    max = prop.IntegerValue.GetValueOrDefault(max)
                End If
            End If

            Dim num = GetLicensedUsers(type)
            ' Unlike CanAdd, a count equal to the limit passes: 5 users under a limit of 5 are
            ' valid here, though a sixth cannot be added.
            If (num <= max) Then Return

            ' The message resource depends on the type, and both exceptions carry the count and
            ' the limit.
            If (type = UserLicenseType.FullPermissions) Then
                Dim msg As String = My.Resources.MAX_USERS_EXCEEDED_FULL
                Throw New LicenseException(msg, num, max)
            End If

            If (type = UserLicenseType.ReadOnly) Then
                Dim msg As String = My.Resources.MAX_USERS_EXCEEDED_READONLY
                Throw New LicenseException(msg, num, max)
            End If
        End Sub

        Private Shared Function GetProperty(ByVal id As String) As Sydatra.Core.Licensing.License.Property
            ' Nothing when no license is registered, which the callers turn into their defaults.
            Return (GetLicense()?.Product.Properties(id))
        End Function

        Private Shared Function GetLicense() As Sydatra.Core.Licensing.License
            Return (ProductRegistry.GetLicense(Application.ProductID, False))
        End Function
    End Class
End Namespace
