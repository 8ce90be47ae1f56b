' Defines the WCF data contracts used by the security services and thin client classes that call
' those services. Every client derives from ServiceClient(Of T), implements the same interface it
' targets, and forwards each call unchanged through the base Invoke with a lambda. The remote call
' and its wrapping in a ServiceResponse happen in that base class. Every contract shares one XML
' namespace, so renaming that string breaks compatibility with existing callers. Each class that
' has a member marked NotLogged also carries HasNotLogged on the class.
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Security

    ''' <summary>
    ''' The explicit Name fixes the wire name as SyncSettings, so renaming the class does not change
    ''' serialization, but editing this Name does.
    ''' </summary>
    <DataContract(Name:="SyncSettings", [Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    <HasNotLogged()>
    Public NotInheritable Class SyncSettingsDTO

        ''' <summary>
        ''' This is nullable, so a settings record can travel without an identifier. An unset value
        ''' is serialized as nil rather than an empty Guid.
        ''' </summary>
        <DataMember()>
        Public Property ID() As Guid?

        <DataMember()>
        Public Property DomainName As String

        <DataMember()>
        Public Property BaseDN As String

        <DataMember()>
        Public Property IsEnabled As Boolean

        <DataMember()>
        Public Property HostName As String

        ''' <summary>
        ''' Nullable, so a port can be left out instead of being sent as 0.
        ''' </summary>
        <DataMember()>
        Public Property HostPort As Integer?

        ''' <summary>
        ''' The credential pair is marked NotLogged, and the class-level HasNotLogged pairs with
        ''' these marks.
        ''' </summary>
        <DataMember()>
        <NotLogged()>
        Public Property Username As String

        <DataMember()>
        <NotLogged()>
        Public Property Password As String

        <DataMember()>
        Public Property GroupFilter As String

        <DataMember()>
        Public Property GroupDescription As String

        <DataMember()>
        Public Property GroupMember As String

        <DataMember()>
        Public Property GroupMemberAdd As Boolean

        <DataMember()>
        Public Property GroupMemberApprove As Boolean


        <DataMember()>
        Public Property UserFilter As String

        <DataMember()>
        Public Property UserAccount As String

        <DataMember()>
        Public Property UserDescription As String

        <DataMember()>
        Public Property UserEmail As String

        <DataMember()>
        Public Property UserFirstName As String

        <DataMember()>
        Public Property UserLastName As String

        <DataMember()>
        Public Property UserTitle As String

        <DataMember()>
        Public Property UserDepartment As String

        <DataMember()>
        Public Property UserSyncAtLogin As Boolean

    End Class

    ''' <summary>
    ''' No Name is given, so the contract name defaults to the class name IdentityResults, unlike
    ''' the explicitly named DTOs.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class IdentityResults

        ''' <summary>
        ''' Count is a separate member and is not derived from Identities here, so its value can
        ''' differ from Identities.Count.
        ''' </summary>
        <DataMember()>
        Public Property Count As Long

        ''' <summary>
        ''' The initializer gives a new instance an empty list. DataContractSerializer does not run
        ''' initializers when deserializing, so a missing element leaves this as Nothing.
        ''' </summary>
        <DataMember()>
        Public Property Identities As New IdentityResultListDTO

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class IdentityResultDTO

        <DataMember()>
        Public Property IdentityID As Integer

        <DataMember()>
        Public Property AccountName As String

        <DataMember()>
        Public Property DisplayName As String

    End Class

    ''' <summary>
    ''' ItemName makes each element serialize as &lt;Identity&gt;. Without it, the item name would
    ''' default to the item's contract name, IdentityResultDTO.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Identity")>
    Public NotInheritable Class IdentityResultListDTO
        Inherits List(Of IdentityResultDTO)

    End Class

    Public NotInheritable Class IdentityServiceClient
        Inherits ServiceClient(Of IIdentityService)
        Implements IIdentityService

#Region " Query "

        Public Function Query(text As String) As ServiceResponse(Of IdentityResults) Implements IIdentityService.Query
            ' The lambda captures text and runs against the service proxy that the base class
            ' supplies. The result comes back wrapped in whatever ServiceResponse Invoke builds.
            Return Invoke(Function(service) service.Query(text))
        End Function

#End Region

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class UserLoginsDTO

        <DataMember()>
        Public Property Year As Integer

        <DataMember()>
        Public Property Month As Integer

        <DataMember()>
        Public Property MonthName As String

        <DataMember()>
        Public Property Department As String

        <DataMember()>
        Public Property Count As Integer

    End Class

    ''' <summary>
    ''' Each entry serializes as &lt;Item&gt;. The two constructors allow building an empty
    ''' collection or copying from an existing sequence.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Item")>
    Public NotInheritable Class UserLoginsCollection
        Inherits List(Of UserLoginsDTO)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(items As IEnumerable(Of UserLoginsDTO))
            ' The List(Of T) copy constructor throws ArgumentNullException when items is Nothing.
            MyBase.New(items)
        End Sub

    End Class

    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class UserLoginsRequest

        ''' <summary>
        ''' Cutoff and Months are nullable, so either can be omitted from a request instead of being
        ''' sent as a default date or 0.
        ''' </summary>
        <DataMember()>
        Public Property Cutoff As DateTime?

        <DataMember()>
        Public Property Months As Integer?

        <DataMember()>
        Public Property ByDepartment As Boolean

        ''' <summary>
        ''' Global anchors the lookup at the root namespace, so a namespace nested under Security
        ''' cannot shadow Sydatra. As with Identities, the empty default is not recreated during
        ''' deserialization.
        ''' </summary>
        <DataMember()>
        Public Property UserIDs As New Global.Sydatra.Services.Collections.IntegerCollection

    End Class

    Public NotInheritable Class LoginServiceClient
        Inherits ServiceClient(Of ILoginService)
        Implements ILoginService

#Region " GetApplicationID "

        Public Function GetApplicationID() As ServiceResponse(Of String) Implements ILoginService.GetApplicationID
            Return Invoke(Function(service) service.GetApplicationID())
        End Function

#End Region

#Region " GetAuthenticationMode "

        Public Function GetAuthenticationMode() As ServiceResponse(Of AuthenticationMode) Implements ILoginService.GetAuthenticationMode
            Return Invoke(Function(service) service.GetAuthenticationMode())
        End Function

#End Region

#Region " Login"

        ''' <summary>
        ''' The whole CredentialsDTO, Password included, is captured by the lambda and passed to the
        ''' service as is.
        ''' </summary>
        Public Function Login(credentials As CredentialsDTO) As ServiceResponse(Of UserDTO) Implements ILoginService.Login
            Return Invoke(Function(service) service.Login(credentials))
        End Function

#End Region

    End Class

    ''' <summary>
    ''' These are plain counts with no range checks in this class, so a negative or zero value is
    ''' sent unchanged.
    ''' </summary>
    <DataContract(Name:="PasswordPolicy", [Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class PasswordPolicyDTO

        <DataMember()>
        Public Property MinLength As Integer

        <DataMember()>
        Public Property MinUpper As Integer

        <DataMember()>
        Public Property MinLower As Integer

        <DataMember()>
        Public Property MinDigits As Integer

        <DataMember()>
        Public Property MinSpecial As Integer

    End Class

    Public NotInheritable Class PasswordServiceClient
        Inherits ServiceClient(Of IPasswordService)
        Implements IPasswordService

#Region " GetPasswordPolicyMessage "

        Public Function GetPasswordPolicyMessage() As ServiceResponse(Of String) Implements IPasswordService.GetPasswordPolicyMessage
            Return Invoke(Function(service) service.GetPasswordPolicyMessage())
        End Function

#End Region

#Region " SavePasswordPolicy "

        ''' <summary>
        ''' Returns the non-generic ServiceResponse, which carries an outcome and no payload.
        ''' </summary>
        Public Function SavePasswordPolicy(policy As PasswordPolicyDTO) As ServiceResponse Implements IPasswordService.SavePasswordPolicy
            Return Invoke(Function(service) service.SavePasswordPolicy(policy))
        End Function

#End Region

#Region " LoadPasswordPolicy "

        Public Function LoadPasswordPolicy() As ServiceResponse(Of PasswordPolicyDTO) Implements IPasswordService.LoadPasswordPolicy
            Return Invoke(Function(service) service.LoadPasswordPolicy())
        End Function

#End Region

#Region " ChangePassword "

        ''' <summary>
        ''' Unlike SetPassword, this call carries the old password, so the service receives all
        ''' three strings.
        ''' </summary>
        Public Function ChangePassword(username As String, oldPassword As String, newPassword As String) As ServiceResponse Implements IPasswordService.ChangePassword
            Return Invoke(Function(service) service.ChangePassword(username, oldPassword, newPassword))
        End Function

#End Region

#Region " SetPassword "

        Public Function SetPassword(username As String, newPassword As String) As ServiceResponse Implements IPasswordService.SetPassword
            Return Invoke(Function(service) service.SetPassword(username, newPassword))
        End Function

#End Region

#Region " RequestPasswordReset "

        ''' <summary>
        ''' The reset calls take an email, then a code, then the code with a new password. This
        ''' client passes each through and does not enforce their order.
        ''' </summary>
        Public Function RequestPasswordReset(email As String) As ServiceResponse Implements IPasswordService.RequestPasswordReset
            Return Invoke(Function(service) service.RequestPasswordReset(email))
        End Function

#End Region

#Region " ValidatePasswordResetCode "

        Public Function ValidatePasswordResetCode(code As String) As ServiceResponse Implements IPasswordService.ValidatePasswordResetCode
            Return Invoke(Function(service) service.ValidatePasswordResetCode(code))
        End Function

#End Region

#Region " ResetPassword "

        Public Function ResetPassword(code As String, newPassword As String) As ServiceResponse Implements IPasswordService.ResetPassword
            ' Both arguments are captured by the lambda and forwarded without checks. Empty or
            ' null values reach the service unchanged.
            Return Invoke(Function(service) service.ResetPassword(code, newPassword))
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Contract named Credentials on the wire. Login sends it, and only Password is marked
    ''' NotLogged.
    ''' </summary>
    <DataContract(Name:="Credentials", [Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    <HasNotLogged()>
    Public NotInheritable Class CredentialsDTO

        <DataMember()>
        Public Property Username As String

        <DataMember()>
        <NotLogged()>
        Public Property Password As String

    End Class

    ''' <summary>
    ''' Wire name Register. As with Credentials, only Password is marked NotLogged, and the class
    ''' carries HasNotLogged to match.
    ''' </summary>
    <DataContract(Name:="Register", [Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    <HasNotLogged()>
    Public NotInheritable Class RegisterDTO

        <DataMember()>
        Public Property Username As String

        <DataMember()>
        <NotLogged()>
        Public Property Password As String

        <DataMember()>
        Public Property FirstName As String

        <DataMember()>
        Public Property LastName As String

        <DataMember()>
        Public Property Email As String

    End Class

End Namespace
