''' <summary>
''' Identity details for a <see cref="LorroZa.Web.Security.User"/> or a <see cref="LorroZa.Web.Security.ClientApplication"/> object.
''' </summary>
Public Class Identity

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Sets all three properties at once; MaintenanceUserSettings builds the Identity it keeps for
    ''' each user through this constructor.
    ''' </summary>
    Public Sub New(id As Integer, name As String, displayName As String)
        Me.ID = id
        Me.Name = name
        Me.DisplayName = displayName
    End Sub


    Public Property ID As Integer
    Public Property Name As String
    Public Property DisplayName As String
End Class

''' <summary>
''' Adds profile, account-state, license and role details to the ID, Name and DisplayName inherited
''' from Identity.
''' </summary>
Public Class User
    Inherits Identity
    Public Const ROLE_ADMINISTRATOR As String = "Administrators"
    Public Const ROLE_SYSTEM_ADMINISTRATOR As String = "System Administrators"
    Public Property FirstName As String
    Public Property LastName As String
    Public Property Email As String
    Public Property IsBuiltIn As String
    Public Property IsDisabled As Boolean
    Public Property IsLocked As Boolean
    Public Property IsApproved As Boolean
    Public Property IsVerified As Boolean
    Public Property IsPasswordChangedRequired As Boolean
    Public Property LastLogin As Date?
    Public Property LastSync As Date?
    Public Property LicenseType As LorroZa.Services.Security.UserLicenseType
    ''' <summary>
    ''' The list is not created here, so it stays Nothing until a caller assigns one.
    ''' </summary>
    Public Property Roles As IList(Of String)
End Class
