Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    ''' UserArbiter gets a hold of the user you want to manage here and handles 
    ''' processing any feature logic working behind the scene for data management.
    ''' </summary>
    Public Class UserArbiter
        Inherits Web.UI.FeatureSets.Arbiter(Of Services.Security.UserDTO, UserUIO)

        ''' <summary>
        ''' Every load, create and save call goes through this service client, and each arbiter
        ''' instance builds its own.
        ''' </summary>
        Private _userService As IUserService

        ''' <summary>
        ''' The arbiter creates its own UserServiceClient, so no other service can be passed in from
        ''' outside.
        ''' </summary>
        Public Sub New()
            _userService = New UserServiceClient()
        End Sub

#Region "Member Functions"

        ''' <summary>
        ''' Returns the user for the current ID; a service error is raised as a rule violation.
        ''' </summary>
        Protected Overrides Function OnLoad() As Services.Security.UserDTO
            Dim dto As UserDTO = Nothing
            ' This reads ID.Value, so ID must hold a value before a load.
            Dim response = _userService.LoadUser(ID.Value)
            If Not response.HasError Then
                dto = response.Data
            Else
                RuleViolationManager.Throw(response.Error)
            End If
            Return dto
        End Function

        ''' <summary>
        ''' Save errors are collected in Errors rather than thrown, so the commit returns normally
        ''' and callers must check Errors.
        ''' </summary>
        Protected Overrides Sub OnCommit(ByVal dto As Services.Security.UserDTO)
            Dim response = _userService.SaveUser(dto)
            If response.HasError Then
                Errors.AddError(response.Error)
            End If
        End Sub

        ''' <summary>
        ''' Adds the user and, only on success, copies the ID the service assigned onto Target.
        ''' </summary>
        Protected Overrides Sub OnCreate(ByVal dto As Services.Security.UserDTO)
            Dim response = _userService.AddUser(dto)
            If response.HasError Then
                Errors.AddError(response.Error)
                ' Returning here leaves Target.ID unchanged when the add fails, so it only changes
                ' after a successful add.
                Return
            End If
            ' On success, response.Data is the ID of the newly added user.
            Target.ID = response.Data
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' UserUIO represents the control data built from our User Module
    ''' </summary>
    Public Class UserUIO

#Region "Properties"

        ''' <summary>The ID of the object to retrieve configuration data</summary>
        ''' <returns>The ID of the object to retrieve configuration data</returns>
        ''' <value>Sets the ID of the object to retrieve configuration data</value>
        Public Property ID As Integer?

        ''' <summary>Sets the User Name</summary>
        ''' <returns>The User Name</returns>
        ''' <value>Sets the User Name</value>
        Public Property Name As String

        ''' <summary>Sets the User First Name</summary>
        ''' <returns>The User First Name</returns>
        ''' <value>Sets the User First Name</value>
        Public Property FirstName As String

        ''' <summary>Sets the User Last Name</summary>
        ''' <returns>The User Last Name</returns>
        ''' <value>Sets the User Last Name</value>
        Public Property LastName As String

        ''' <summary>Sets the User Email</summary>
        ''' <returns>The User Email</returns>
        ''' <value>Sets the User Email</value>
        Public Property Email As String

        ''' <summary>Sets the User Description</summary>
        ''' <returns>The User Description</returns>
        ''' <value>Sets the User Description </value>
        Public Property Description As String

        ''' <summary>Sets the User Title</summary>
        ''' <returns>The User Title</returns>
        ''' <value>Sets the User Title</value>
        Public Property Title As String

        ''' <summary>Sets the User Department</summary>
        ''' <returns>The User Department</returns>
        ''' <value>Sets the User Department</value>
        Public Property Department As String

        ''' <summary>Sets the User Last Login</summary>
        ''' <returns>The User Last Login</returns>
        ''' <value>Sets the User Last Login</value>
        Public Property LastLogin As DateTime?

        ''' <summary>Sets the User Is Approved status</summary>
        ''' <returns>The User Is Approved status</returns>
        ''' <value>Sets the User Is Approved status</value>
        Public Property IsApproved As Boolean

        ''' <summary>Sets the User is Disabled status</summary>
        ''' <returns>The User is Disabled status</returns>
        ''' <value>Sets the User is Disabled status</value>
        Public Property IsDisabled As Boolean

        ''' <summary>Sets the User is Verified status</summary>
        ''' <returns>The User is Verified status</returns>
        ''' <value>Sets the User is Verified status</value>
        Public Property IsVerified As Boolean

        ''' <summary>Sets the User is Locked status</summary>
        ''' <returns>The User is Locked status</returns>
        ''' <value>Sets the User is Locked status</value>
        Public Property IsLocked As Boolean

        ''' <summary>Sets the User Is Password Change Required status</summary>
        ''' <returns>The User Is Password Change Required status</returns>
        ''' <value>Sets the User Is Password Change Required status</value>
        Public Property IsPasswordChangeRequired As Boolean

        ''' <summary>Sets the User License Type</summary>
        ''' <returns>The User License Type</returns>
        ''' <value>Sets the User License Type</value>
        Public Property LicenseType As UserLicenseType

        ''' <summary>Sets the added User to Group IDs</summary>
        ''' <returns>The added User to Group IDs</returns>
        ''' <value>Sets the added User to Group IDs</value>
        Public Property GroupsAdded As List(Of Integer)

        ''' <summary>Sets the to be removed User from Group IDs</summary>
        ''' <returns>The to be removed User from the Group IDs</returns>
        ''' <value>Sets the to be removed User from the Group IDs</value>
        Public Property GroupsRemoved As List(Of Integer)

        ''' <summary>Sets Created By</summary>
        ''' <returns>Created By</returns>
        ''' <value>Sets the Created By</value>
        Public Property CreatedBy As String

        ''' <summary>Sets the Created Date</summary>
        ''' <returns>Created Date</returns>
        ''' <value>Sets the Created Date</value>
        Public Property CreatedDate As DateTime?

        ''' <summary>Sets the Changed By</summary>
        ''' <returns>Changed By</returns>
        ''' <value>Sets the Changed By</value>
        Public Property ChangedBy As String

        ''' <summary>Sets the Changed Date</summary>
        ''' <returns>Changed Date</returns>
        ''' <value>Sets the Changed Date</value>
        Public Property ChangedDate As DateTime?

#End Region

    End Class

End Namespace
