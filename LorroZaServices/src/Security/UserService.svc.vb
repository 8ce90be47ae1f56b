' Defines the serialized contracts for user administration and a client proxy that sends them. Two
' request classes each carry a batch operation over a list of user IDs. UserDTO is the serialized
' user, published under the contract name User. RoleCollection serializes its role names with each
' item named Role. UserServiceClient forwards each interface call to the base class's Invoke,
' handing it a lambda that calls the same member on the service instance Invoke provides.
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks


Namespace Security

#Region " Requests "

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class DeleteUsersRequest

        ''' <summary>
        ''' A request built in code starts with an empty ID list. The DataContract serializer does
        ''' not run constructors, so a deserialized request gets UserIDs only from the incoming
        ''' data.
        ''' </summary>
        Public Sub New()
            UserIDs = New IntegerCollection()
        End Sub

        <DataMember>
        Public Property UserIDs As IntegerCollection

        <DataMember>
        Public Property RemoveReferences As Boolean

    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class SetPropertiesRequest

        Public Sub New()
            UserIDs = New IntegerCollection()
        End Sub

        <DataMember>
        Public Property Title As String

        <DataMember>
        Public Property Department As String

        ''' <summary>
        ''' Nullable, unlike the Boolean on UserDTO, so a request can hold no value here at all,
        ''' which is distinct from False. LicenseType below follows the same pattern.
        ''' </summary>
        <DataMember>
        Public Property IsDisabled As Boolean?

        <DataMember>
        Public Property LicenseType As UserLicenseType?

        <DataMember>
        Public Property UserIDs As IntegerCollection

    End Class

#End Region

#Region " User DTO "

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="User")>
    Public NotInheritable Class UserDTO

        ''' <summary>
        ''' Const values are copied into calling assemblies at compile time, so changing either
        ''' string requires rebuilding every caller that uses it.
        ''' </summary>
        Public Const ROLE_ADMINISTRATOR As String = "Administrators"
        Public Const ROLE_SYSTEM_ADMINISTRATOR As String = "System Administrators"

        ''' <summary>
        ''' Nullable, so a user can be sent with no ID. AddUser likewise returns its result as
        ''' Integer?.
        ''' </summary>
        <DataMember>
        Public Property Id As Integer?

        <DataMember>
        Public Property Name As String

        <DataMember>
        Public Property Description As String

        <DataMember>
        Public Property DisplayName As String

        <DataMember>
        Public Property Email As String

        <DataMember>
        Public Property FirstName As String

        <DataMember>
        Public Property LastName As String

        <DataMember>
        Public Property Title As String

        <DataMember>
        Public Property Department As String

        <DataMember>
        Public Property IsBuiltIn As Boolean

        <DataMember>
        Public Property IsDisabled As Boolean

        <DataMember>
        Public Property IsLocked As Boolean

        <DataMember>
        Public Property IsApproved As Boolean

        <DataMember>
        Public Property IsVerified As Boolean

        <DataMember>
        Public Property IsPasswordChangeRequired As Boolean

        <DataMember>
        Public Property LastLogin As DateTime?

        <DataMember>
        Public Property LastSync As DateTime?

        <DataMember>
        Public Property LicenseType As UserLicenseType

        ''' <summary>
        ''' No constructor creates Roles, GroupsAdded or GroupsRemoved, so each stays Nothing until
        ''' assigned in code or supplied by incoming data.
        ''' </summary>
        <DataMember>
        Public Property Roles As RoleCollection

        <DataMember>
        Public Property CreatedBy As String

        <DataMember>
        Public Property CreatedDate As DateTime?

        <DataMember>
        Public Property ChangedBy As String

        <DataMember>
        Public Property ChangedDate As DateTime?

        <DataMember>
        Public Property GroupsAdded As List(Of Integer)

        <DataMember>
        Public Property GroupsRemoved As List(Of Integer)

    End Class

    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Role")>
    Public NotInheritable Class RoleCollection
        Inherits List(Of String)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the given names into the new list. The List(Of T) constructor throws
        ''' ArgumentNullException when roles is Nothing.
        ''' </summary>
        Public Sub New(roles As IEnumerable(Of String))
            MyBase.New(roles)
        End Sub

    End Class

#End Region

#Region " UserServiceClient "


    ''' <summary>
    '''     UserServiceClient
    ''' </summary>
    Public NotInheritable Class UserServiceClient
        Inherits ServiceClient(Of IUserService)
        Implements IUserService

        Public Function AddUser(user As UserDTO) As ServiceResponse(Of Integer?) Implements IUserService.AddUser
            ' Each lambda captures its method's argument, so the value is read when Invoke runs
            ' the lambda rather than when the lambda is created.
            Return MyBase.Invoke(Of ServiceResponse(Of Integer?))(Function(service As IUserService) service.AddUser(user))
        End Function

        Public Function ChangeEmailAddress(newEmail As String) As ServiceResponse Implements IUserService.ChangeEmailAddress
            Return MyBase.Invoke(Of ServiceResponse)(Function(service As IUserService) service.ChangeEmailAddress(newEmail))
        End Function

        ''' <summary>
        ''' The batch operations, DeleteUsers here and SetProperties below, return a TaskDTO inside
        ''' the response. SaveUser and ChangeEmailAddress return a plain ServiceResponse.
        ''' </summary>
        Public Function DeleteUsers(req As DeleteUsersRequest) As ServiceResponse(Of TaskDTO) Implements IUserService.DeleteUsers
            Return MyBase.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service As IUserService) service.DeleteUsers(req))
        End Function

        Public Function GetUserLogins(req As UserLoginsRequest) As ServiceResponse(Of UserLoginsCollection) Implements IUserService.GetUserLogins
            Return MyBase.Invoke(Of ServiceResponse(Of UserLoginsCollection))(Function(service As IUserService) service.GetUserLogins(req))
        End Function

        Public Function LoadUser(id As Integer) As ServiceResponse(Of UserDTO) Implements IUserService.LoadUser
            Return MyBase.Invoke(Of ServiceResponse(Of UserDTO))(Function(service As IUserService) service.LoadUser(id))
        End Function

        Public Function LoadUserByName(name As String) As ServiceResponse(Of UserDTO) Implements IUserService.LoadUserByName
            Return MyBase.Invoke(Of ServiceResponse(Of UserDTO))(Function(service As IUserService) service.LoadUserByName(name))
        End Function

        Public Function SaveUser(user As UserDTO) As ServiceResponse Implements IUserService.SaveUser
            Return MyBase.Invoke(Of ServiceResponse)(Function(service As IUserService) service.SaveUser(user))
        End Function

        Public Function SetProperties(req As SetPropertiesRequest) As ServiceResponse(Of TaskDTO) Implements IUserService.SetProperties
            Return MyBase.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service As IUserService) service.SetProperties(req))
        End Function

    End Class

#End Region

End Namespace
