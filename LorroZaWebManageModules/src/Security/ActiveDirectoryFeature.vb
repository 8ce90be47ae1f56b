' Edits the directory sync settings of a SyncSettingsUIO target through attribute-declared
' editors. The settings cover the domain, the host connection, group mapping and user attribute
' mapping. Load copies target values into the properties, and Save copies every one back, password
' included. Each validated field names its own status code through MapErrorCodes. Order numbers
' restart at 1 in each commented group, and twice within Groups.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace Security
    <ResourceAssignment(GetType(Features), "ActiveDirectory")>
    Public Class ActiveDirectoryFeature
        Inherits Feature(Of SyncSettingsUIO)

        'Domain
        <Order(1), Required, StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_DomainRequired)>
        Public Property DomainName As String
        ''' <summary>
        ''' Not Required and has no length limit, unlike the other string fields here.
        ''' </summary>
        <Order(2), StringEditor()>
        Public Property BaseDN As String
        <Order(3), BooleanEditor()>
        Public Property IsEnabled As Boolean
        'Host
        <Order(1), Required, StringEditor(Max:=100), MapErrorCodes(StatusCodes.AD_HostRequired)>
        Public Property HostName As String
        ''' <summary>
        ''' Nullable and not Required, so an empty port stays Nothing through Load and Save. No
        ''' range is set on this editor.
        ''' </summary>
        <Order(2), IntegerEditor()>
        Public Property HostPort As Integer?
        ''' <summary>
        ''' Not marked Required, although it carries a status code of its own.
        ''' </summary>
        <Order(3), StringEditor(Max:=100), MapErrorCodes(StatusCodes.AD_UsernameRequired)>
        Public Property Username As String
        <Order(4), PasswordEditor()>
        Public Property Password As String
        'Groups
        <Order(1), BooleanEditor()>
        Public Property GroupMemberAdd As Boolean
        ''' <summary>
        ''' UserSyncAtLogin below is declared with the group flags but is copied in the Users
        ''' section of Load and Save.
        ''' </summary>
        <Order(2), BooleanEditor()>
        Public Property GroupMemberApprove As Boolean
        <Order(3), BooleanEditor()>
        Public Property UserSyncAtLogin As Boolean
        ''' <summary>
        ''' A second Order sequence starts here for the group attribute names, separate from the
        ''' three flags above.
        ''' </summary>
        <Order(1), Required, StringEditor(Max:=100), MapErrorCodes(StatusCodes.AD_GroupFilterRequired)>
        Public Property GroupFilter As String
        <Order(2), Required, StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_GroupMemberRequired)>
        Public Property GroupMember As String
        <Order(3), StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_GroupDescriptionRequired)>
        Public Property GroupDescription As String
        'Users
        <Order(1), Required, StringEditor(Max:=100), MapErrorCodes(StatusCodes.AD_UserFilterRequired)>
        Public Property UserFilter As String
        ''' <summary>
        ''' UserFilter, UserAccount and UserEmail are the only Required fields in the user mapping.
        ''' Description, name, title and department may be left empty.
        ''' </summary>
        <Order(2), Required, StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_UserAccountRequired)>
        Public Property UserAccount As String
        <Order(3), Required, StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_UserEmailRequired)>
        Public Property UserEmail As String
        <Order(4), StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_UserDescriptionRequired)>
        Public Property UserDescription As String
        <Order(5), StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_UserFirstNameRequired)>
        Public Property UserFirstName As String
        <Order(6), StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_UserLastNameRequired)>
        Public Property UserLastName As String
        <Order(7), StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_UserTitleRequired)>
        Public Property UserTitle As String
        <Order(8), StringEditor(Max:=50), MapErrorCodes(StatusCodes.AD_UserDepartmentRequired)>
        Public Property UserDepartment As String

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Password is not read from the target, so its editor starts empty. The fields are copied
        ''' group by group, not in declaration order.
        ''' </summary>
        Public Overrides Sub Load()
            'Domain
            Me.DomainName = Target.DomainName
            Me.BaseDN = Target.BaseDN
            Me.IsEnabled = Target.IsEnabled
            'Host
            Me.HostName = Target.HostName
            Me.HostPort = Target.HostPort
            Me.Username = Target.Username
            'Groups
            Me.GroupFilter = Target.GroupFilter
            Me.GroupDescription = Target.GroupDescription
            Me.GroupMember = Target.GroupMember
            Me.GroupMemberAdd = Target.GroupMemberAdd
            Me.GroupMemberApprove = Target.GroupMemberApprove
            'Users
            Me.UserFilter = Target.UserFilter
            Me.UserAccount = Target.UserAccount
            Me.UserDescription = Target.UserDescription
            Me.UserEmail = Target.UserEmail
            Me.UserFirstName = Target.UserFirstName
            Me.UserLastName = Target.UserLastName
            Me.UserTitle = Target.UserTitle
            Me.UserDepartment = Target.UserDepartment
            Me.UserSyncAtLogin = Target.UserSyncAtLogin
        End Sub

        ''' <summary>
        ''' Every property is written back, including Password, which Load never filled. A blank
        ''' password editor therefore overwrites the stored value.
        ''' </summary>
        Public Overrides Sub Save()
            'Domain
            Target.DomainName = Me.DomainName
            Target.BaseDN = Me.BaseDN
            Target.IsEnabled = Me.IsEnabled
            'Host
            Target.HostName = Me.HostName
            Target.HostPort = Me.HostPort
            Target.Username = Me.Username
            ' The only Save line with no Load counterpart.
            Target.Password = Me.Password
            'Groups
            Target.GroupFilter = Me.GroupFilter
            Target.GroupDescription = Me.GroupDescription
            Target.GroupMember = Me.GroupMember
            Target.GroupMemberAdd = Me.GroupMemberAdd
            Target.GroupMemberApprove = Me.GroupMemberApprove
            'Users
            Target.UserFilter = Me.UserFilter
            Target.UserAccount = Me.UserAccount
            Target.UserDescription = Me.UserDescription
            Target.UserEmail = Me.UserEmail
            Target.UserFirstName = Me.UserFirstName
            Target.UserLastName = Me.UserLastName
            Target.UserTitle = Me.UserTitle
            Target.UserDepartment = Me.UserDepartment
            Target.UserSyncAtLogin = Me.UserSyncAtLogin
        End Sub

    End Class

End Namespace
