Imports Sydatra.Core.Security
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Security

''' <summary>
''' An entity's permissions through the entity service's client, with the permission sets that the server's start
''' registers (SecurityManager): read, changed for the administrator and a group, and explained for the group.
''' </summary>
Public Class EntitySecurityTests

    Public Sub New()
        Server.Init()
        ' As ServerManager.Init does before the services run.
        LorroZa.Server.Security.SecurityManager.Init()
    End Sub

    <Fact>
    Public Sub AnEntitysPermissionsAreChangedForTheAdministratorAndAGroupAndExplained()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsUser("admin")
            ' The type as the Manage area adds it, the entity as a rule's new-entity makes it.
            Dim added = New LorroZa.Services.EntityTypes.EntityTypeServiceClient().AddEntityType(New LorroZa.Services.EntityTypes.EntityTypeDTO With {
                .CustomID = "vault." & token, .Name = "Vault", .Icon = "key.png", .IsSecurable = True})
            Assert.False(added.HasError, added.Error?.Message)
            Dim typeID = added.Data.Value
            Dim entityID, adminID, everyoneID As Integer
            Using New DataSession
                entityID = LorroZa.Core.EntityType.Load(typeID).CreateEntity("Vault " & token).Id
                adminID = LorroZa.Core.Security.User.GetCurrentUser().Id
                everyoneID = LorroZa.Core.Security.Group.GetEveryone().Id
            End Using
            Dim client As New EntityServiceClient()

            Dim before = client.GetSecurity(New GetSecurityRequest With {.EntityTypeID = typeID, .EntityID = entityID})
            Assert.False(before.HasError, before.Error?.Message)
            Assert.True(before.Data.IsEditable)
            Dim names = before.Data.Permissions.Where(Function(p) Not p.IsBasic).ToDictionary(Function(p) p.Value, Function(p) p.Name)
            Assert.Equal({1, 2, 4, 8, 16, 32, 64, 512, 4096, 8192, 16384}, names.Keys.OrderBy(Function(v) v))
            Assert.Equal("Read", names(1))

            Dim acl As New ACL_DTO With {.Type = ACL_Type.Security, .ACEs = New ACE_Collection From {
                New ACE_DTO With {.IdentityID = adminID, .Allowed = 28687},
                New ACE_DTO With {.IdentityID = everyoneID, .Allowed = 1 Or 16, .Denied = 16}}}
            Dim saved = client.SetSecurity(New SetSecurityRequest With {.EntityID = entityID, .ACL = acl})
            Assert.False(saved.HasError, saved.Error?.Message)
            Dim after = client.GetSecurity(New GetSecurityRequest With {.EntityTypeID = typeID, .EntityID = entityID})
            Assert.Equal({(everyoneID, 17, 16), (adminID, 28687, 0)},
                         after.Data.ACL.ACEs.OrderBy(Function(a) a.IdentityID).Select(Function(a) (a.IdentityID, a.Allowed, a.Denied)))

            ' The group's own entry explains each permission: a denied bit wins over the same bit allowed.
            Dim effective = client.GetPermissions(New GetPermissionsRequest With {.EntityID = entityID, .IdentityID = everyoneID})
            Assert.False(effective.HasError, effective.Error?.Message)
            Dim read = effective.Data.Single(Function(p) p.ExpandedName = names(1))
            Dim deleteItem = effective.Data.Single(Function(p) p.ExpandedName = names(16))
            Dim editData = effective.Data.Single(Function(p) p.ExpandedName = names(2))
            Assert.Equal((True, False, everyoneID), (read.Allowed, read.Denied, read.Sources.Single().IdentityID))
            Assert.Equal((False, True), (deleteItem.Allowed, deleteItem.Denied))
            Assert.Equal((False, False), (editData.Allowed, editData.Denied))
        End Using
    End Sub

End Class
