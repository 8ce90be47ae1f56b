Imports Sydatra.Core.Security
Imports LorroZa.Core.Security
Imports LorroZa.Services.Security

''' <summary>
''' The permissions that an ACL gives each user, as the services check them (ACL.HasPermissions): the allows of the
''' user's groups (Everyone included) less any group's deny, everything for an administrator, the read bit only for a
''' read-only licence. The ACL and the identities are stored and read back.
''' </summary>
Public Class AclTests

    Public Sub New()
        Installed.Init()
    End Sub

    Private Shared Function NewUser(name As String, licence As UserLicenseType) As User
        Dim usr As New User(name) With {.LicenseType = licence}
        usr.Persist()
        Return usr
    End Function

    <Fact>
    Public Sub AGroupsAceGrantsItsMembersAndEveryonesDenyHoldsForAll()
        Dim aclID As Integer
        Using CurrentUser.AsSystem()
            Using New DataSession
                Dim editor = NewUser("acl-editor", UserLicenseType.Full)
                Dim reader = NewUser("acl-reader", UserLicenseType.ReadOnly)
                NewUser("acl-outsider", UserLicenseType.Full)
                Dim editors As New Group("ACL Editors")
                editors.Persist()
                editors.Members.Add(editor)
                editors.Members.Add(reader)

                Dim access As New ACL(ACLType.Security)
                access.Add(editors, 7, 0)
                access.Add(Group.GetEveryone(), 1, 4)
                access.Persist()
                aclID = access.Id
            End Using

            Using New DataSession
                Dim access = ACL.Load(aclID)
                Assert.Equal(3, access.GetPermissions(User.LoadByName("acl-editor")))
                Assert.True(access.HasPermissions(2, User.LoadByName("acl-editor")))
                Assert.False(access.HasPermissions(2, User.LoadByName("acl-outsider")))
                Assert.True(access.HasPermissions(1, User.LoadByName("acl-outsider")))
                Assert.Equal(1, access.GetPermissions(User.LoadByName("acl-reader")))
                Assert.True(access.HasPermissions(4, User.LoadByName("admin")))
            End Using
        End Using
    End Sub

End Class
