' Edits a user's profile, license type and status flags and shows login and audit values
' read-only, copying between the target user and these properties in Load and Save. The attribute
' conditions refer by name to methods below. IsCreate hides status and audit fields during
' creation. IsUserApproved locks Approved once the loaded user is approved. The client
' authentication mode decides whether email is required and whether the password-state flags
' appear.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports Sydatra.Client.Environment
Imports LorroZa.Services.Security
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Namespace Security
    <ResourceAssignment(GetType(Features), "User")>
    Public Class UserGeneralFeature
        Inherits Feature(Of UserUIO)

#Region " Constructors "
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
#End Region

#Region " Properties "
        ' General Detail
        <Order(1)>
        <Required>
        <StringEditor(Max:=100)>
        <MapErrorCodes(12, 2)>
        Public Property UserName As String

        ''' <summary>
        ''' Email is required only under simple authentication, as checked by IsLocalAuth. Otherwise
        ''' it may be left blank.
        ''' </summary>
        <Order(2)>
        <EmailAddress>
        <Required("IsLocalAuth", True)>
        <StringEditor(Max:=50)>
        <MapErrorCodes(5, 6, 7)>
        Public Property EmailAddress As String

        <Order(3)>
        <StringEditor(Max:=50)>
        Public Property FirstName As String

        <Order(4)>
        <StringEditor(Max:=50)>
        Public Property LastName As String

        <Order(5)>
        <StringEditor(Max:=50)>
        Public Property Title As String

        <Order(6)>
        <StringEditor(Max:=50)>
        Public Property Department As String

        <Order(7)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String

        ' General details
        <Order(1)>
        <LicenseTypeEditor>
        Public Property LicenseType As UserLicenseType

        ' General Status
        <Order(2)>
        <Ignore("IsCreate", True)>
        <BooleanEditor()>
        Public Property Disabled As Boolean


        ''' <summary>
        ''' The lock reads the target's IsApproved through IsUserApproved, not this property. So an
        ''' unapproved user can be approved here, but not unapproved afterwards.
        ''' </summary>
        <Order(3)>
        <Ignore("IsCreate", True)>
        <Lock("IsUserApproved", True)>
        <BooleanEditor()>
        Public Property Approved As Boolean


        ''' <summary>
        ''' Verified, Locked and PasswordChangeRequired are locked here and hidden under Windows
        ''' authentication. Save still copies their values back to the target.
        ''' </summary>
        <Order(4)>
        <Lock>
        <Ignore("IsWindowsAuth", True)>
        <BooleanEditor()>
        Public Property Verified As Boolean

        <Order(5)>
        <Lock>
        <Ignore("IsWindowsAuth", True)>
        <BooleanEditor()>
        Public Property Locked As Boolean

        <Order(6)>
        <Lock>
        <Ignore("IsWindowsAuth", True)>
        <BooleanEditor()>
        Public Property PasswordChangeRequired As Boolean

        <Order(1)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property LastLogin As String

        <Order(2)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property CreatedBy As String

        <Order(3)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property CreatedDate As String

        <Order(4)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property ChangedBy As String

        <Order(5)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property ChangedDate As String
#End Region

#Region " Overrides "
        Public Overrides Sub Load()
            Me.UserName = Me.Target.Name
            Me.EmailAddress = Me.Target.Email
            Me.FirstName = Me.Target.FirstName
            Me.LastName = Me.Target.LastName
            Me.Title = Me.Target.Title
            Me.Department = Me.Target.Department
            Me.Description = Me.Target.Description
            Me.LicenseType = Me.Target.LicenseType

            Me.Approved = Me.Target.IsApproved
            Me.Disabled = Me.Target.IsDisabled
            Me.Verified = Me.Target.IsVerified
            Me.Locked = Me.Target.IsLocked
            Me.PasswordChangeRequired = Me.Target.IsPasswordChangeRequired

            ' LastLogin stays Nothing when the target has no last login. Otherwise it uses the
            ' date's default ToString, unlike the audit dates, which go through DateUtil.
            If Me.Target.LastLogin.HasValue Then
                Me.LastLogin = Me.Target.LastLogin.Value.ToString
            End If

            Me.CreatedBy = Me.Target.CreatedBy
            Me.CreatedDate = DateUtil.DateToString(Me.Target.CreatedDate)
            Me.ChangedBy = Me.Target.ChangedBy
            Me.ChangedDate = DateUtil.DateToString(Me.Target.ChangedDate)
        End Sub

        ''' <summary>
        ''' Every profile and status field is written back, including the locked ones. LastLogin and
        ''' the audit values are not written back.
        ''' </summary>
        Public Overrides Sub Save()
            Me.Target.Name = Me.UserName
            Me.Target.Email = Me.EmailAddress
            Me.Target.FirstName = Me.FirstName
            Me.Target.LastName = Me.LastName
            Me.Target.Title = Me.Title
            Me.Target.Department = Me.Department
            Me.Target.Description = Me.Description
            Me.Target.LicenseType = Me.LicenseType

            Me.Target.IsApproved = Me.Approved
            Me.Target.IsDisabled = Me.Disabled
            Me.Target.IsVerified = Me.Verified
            Me.Target.IsLocked = Me.Locked
            Me.Target.IsPasswordChangeRequired = Me.PasswordChangeRequired
        End Sub


#End Region

#Region " Methods "
        ''' <summary>
        ''' IsCreate reads the arbiter's IsCreateRequired, so status and audit fields stay hidden
        ''' for the whole create request.
        ''' </summary>
        Public Function IsCreate() As Boolean
            Return Me.Arbiter.IsCreateRequired
        End Function

        Public Function IsUserApproved() As Boolean
            Return Me.Target.IsApproved
        End Function

        ''' <summary>
        ''' Both checks compare the current client environment's mode with one constant. A mode
        ''' matching neither leaves email optional and the password-state flags visible.
        ''' </summary>
        Public Function IsWindowsAuth() As Boolean
            Return ClientEnvironment.AuthenticationMode = ClientEnvironment.AuthenticationModes.WINDOWS_AUTH
        End Function
        Public Function IsLocalAuth() As Boolean
            Return ClientEnvironment.AuthenticationMode = ClientEnvironment.AuthenticationModes.SIMPLE_AUTH
        End Function
#End Region

    End Class
End Namespace
