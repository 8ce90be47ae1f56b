Imports Sydatra.Core.Security
Imports LorroZa.Core
Imports LorroZa.Services.EntityTypes

''' <summary>
''' Relationships between entity types as the Hub's relationship designer makes them (EntityType.IsValidRelationship,
''' then the parent type's Links.Add), on types that the Manage area adds through the entity type service.
''' </summary>
Public Class EntityTypeRelationshipTests

    Public Sub New()
        Server.Init()
    End Sub

    Private Shared Function AddType(name As String) As Integer
        Dim added = New EntityTypeServiceClient().AddEntityType(New EntityTypeDTO With {
            .CustomID = name.ToLowerInvariant(), .Name = name, .Icon = "folder.png"})
        Assert.False(added.HasError, added.Error?.Message)
        Return added.Data.Value
    End Function

    <Fact>
    Public Sub ALinkIsValidUntilItOrTheOppositeLinkStands()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsUser("admin")
            Dim portID = AddType("Port" & token)
            Dim berthID = AddType("Berth" & token)
            Dim craneID = AddType("Crane" & token)

            Using New DataSession
                Dim port = EntityType.Load(portID)
                Assert.True(EntityType.IsValidRelationship(port, EntityType.Load(berthID)))
                port.Links.Add(EntityType.Load(berthID))
            End Using

            Using New DataSession
                Dim port = EntityType.Load(portID)
                Dim berth = EntityType.Load(berthID)
                Assert.Equal({berthID}, port.Links.Select(Function(l) l.ChildType.Id))
                Assert.False(EntityType.IsValidRelationship(port, berth))
                Assert.False(EntityType.IsValidRelationship(berth, port))
                Assert.Throws(Of InvalidOperationException)(Function() berth.Links.Add(port))
                Assert.True(EntityType.IsValidRelationship(berth, EntityType.Load(craneID)))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A link that would close a cycle through a longer chain is refused too (the designer's relationship map walks the
    ''' links down from the root types), while a second path down to a type stays valid.
    ''' </summary>
    <Fact>
    Public Sub ALinkUpToAnAncestorIsInvalid()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsUser("admin")
            Dim ids = {AddType("Fleet" & token), AddType("Ship" & token), AddType("Cabin" & token)}

            Using New DataSession
                EntityType.Load(ids(0)).Links.Add(EntityType.Load(ids(1)))
                EntityType.Load(ids(1)).Links.Add(EntityType.Load(ids(2)))
            End Using

            Using New DataSession
                Assert.False(EntityType.IsValidRelationship(EntityType.Load(ids(2)), EntityType.Load(ids(0))))
                Assert.True(EntityType.IsValidRelationship(EntityType.Load(ids(0)), EntityType.Load(ids(2))))
            End Using
        End Using
    End Sub

End Class
