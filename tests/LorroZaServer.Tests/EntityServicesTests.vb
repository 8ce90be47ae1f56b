Imports System.Threading
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Services.DocumentTypes
Imports LorroZa.Services.Entities
Imports LorroZa.Services.RecycleBin

''' <summary>
''' The entity, recycle-bin and document-type services through their clients, on the installed database.
''' </summary>
Public Class EntityServicesTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so Server.Init runs before every
    ''' test here, not once for the class.
    ''' </summary>
    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' An entity type with a parent entity and its child, stored as the designer and the explorer store them.
    ''' </summary>
    Private Shared Function AddFamily() As (ParentID As Integer, ChildID As Integer)
        ' A fresh GUID makes this call's custom ID unique, so the later Find by custom ID and name
        ' can only match the rows inserted here, even though earlier runs leave their rows in the
        ' database.
        Dim customID = "test." & Guid.NewGuid().ToString("N")
        Using New DataSession
            CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable], [IsRoot]) VALUES (:id, 'Customer', 'customer', 1, 1)") _
                .SetString("id", customID).ExecuteUpdate()
            ' The INSERT ... SELECT looks up the type's generated EntityTypeID from its custom ID
            ' inside the statement, so the new type's ID never has to be read back first.
            Dim insert = "INSERT INTO [dbo].[Entity] ([EntityTypeID], [ParentID], [Name], [Status]) " &
                         "SELECT [EntityTypeID], :parent, :name, 1 FROM [dbo].[Entity_Type] WHERE [CustomID] = :id"
            ' The parent row has a null ParentID. A null value carries no SQL type of its own, so
            ' NHibernateUtil.Int32 gives the parameter one.
            CurrentSession.CreateSQLQuery(insert).SetParameter("parent", Nothing, NHibernate.NHibernateUtil.Int32).SetString("name", "Acme").SetString("id", customID).ExecuteUpdate()
            ' Single() throws unless exactly one entity of this type has the name, so it also
            ' checks that the insert added just one row.
            Dim parentID = EntityBase.Find(customID, "Acme").Single()
            ' The child reuses the same insert, with the parent's ID now bound as an Int32.
            CurrentSession.CreateSQLQuery(insert).SetInt32("parent", parentID).SetString("name", "Acme Europe").SetString("id", customID).ExecuteUpdate()
            Return (parentID, EntityBase.Find(customID, "Acme Europe").Single())
        End Using
    End Function

    ''' <summary>
    ''' The services hand back a task descriptor, not a finished result. This polls IsTaskActive for
    ''' up to 15000 ms and asserts the wait succeeded, so a task that hangs fails the test instead
    ''' of yielding a half-done status.
    ''' </summary>
    Private Shared Function Finish(task As Sydatra.Services.Tasks.TaskDTO) As Sydatra.Services.Tasks.TaskStatusDTO
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(task.TaskID), 15000))
        Return ServiceTask.GetTask(task.TaskID).GetTaskStatus()
    End Function

    ''' <summary>
    ''' Each read opens its own session, so the status reflects what the background task stored, not
    ''' an entity loaded earlier.
    ''' </summary>
    Private Shared Function StatusOf(id As Integer) As EntityStatus
        Using New DataSession
            Return EntityBase.Load(id).Status
        End Using
    End Function

    <Fact>
    Public Sub DeactivatingAnEntityLeavesItsChildImplicitlyInactive()
        Using CurrentUser.AsUser("admin")
            Dim family = AddFamily()

            ' Only the parent's ID is sent. Any change to the child has to come from the service
            ' itself.
            Dim resp = New EntityServiceClient().SetStatus(New SetStatusRequest With {.Active = False, .EntityIds = New List(Of Integer) From {family.ParentID}})
            Assert.False(resp.HasError, resp.Error?.Message)
            Assert.False(Finish(resp.Data).Failed)

            Assert.Equal(EntityStatus.Inactive, StatusOf(family.ParentID))
            ' The child was never named in the request, so it is expected to be
            ' ImplicitlyInactive, a different status from the parent's explicit Inactive.
            Assert.Equal(EntityStatus.ImplicitlyInactive, StatusOf(family.ChildID))
        End Using
    End Sub

    <Fact>
    Public Sub AnEntitySentToTheRecycleBinIsDeletedAndRestoredFromIt()
        Using CurrentUser.AsUser("admin")
            Dim family = AddFamily()

            ' Only the child is deleted. The parent staying Active shows that the deletion does
            ' not spread upward.
            Dim deleted = Finish(New RecycleBinServiceClient().DeleteEntities(New DeleteRequest With {.EntityIds = New List(Of Integer) From {family.ChildID}}).Data)
            Assert.False(deleted.Failed)
            Assert.Equal(EntityStatus.Deleted, StatusOf(family.ChildID))
            Assert.Equal(EntityStatus.Active, StatusOf(family.ParentID))

            ' Restoring by the same ID brings the child back from Deleted to Active.
            Dim restored = Finish(New RecycleBinServiceClient().RestoreEntities(New RestoreRequest With {.EntityIds = New List(Of Integer) From {family.ChildID}}).Data)
            Assert.False(restored.Failed)
            Assert.Equal(EntityStatus.Active, StatusOf(family.ChildID))
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentTypeIsSavedTrimmedAndATooLongNameIsRefused()
        Using CurrentUser.AsUser("admin")
            ' The default document type, as the server's start makes it.
            Dim id As Integer
            Using New DataSession
                id = LorroZa.Core.Files.DocumentType.InitDefault().Id
            End Using

            Dim dto = New DocumentTypeServiceClient().LoadDocumentType(id).Data
            ' Leading and trailing spaces are added so the read-back can show that the save trims
            ' them.
            dto.Description = "  Contracts and letters  "
            Dim saved = New DocumentTypeServiceClient().SaveDocumentType(dto)
            Assert.False(saved.HasError, saved.Error?.Message)
            Assert.Equal("Contracts and letters", New DocumentTypeServiceClient().LoadDocumentType(id).Data.Description)

            ' A 51-character name is expected to be refused. A 50-character name is not tried
            ' here.
            dto.Name = New String("x"c, 51)
            Dim refused = New DocumentTypeServiceClient().SaveDocumentType(dto)
            Assert.True(refused.HasError)
            Assert.Equal(9, refused.Error.Code)
            ' The stored name is still "Default", so the refused save wrote nothing.
            Assert.Equal("Default", New DocumentTypeServiceClient().LoadDocumentType(id).Data.Name)
        End Using
    End Sub

End Class
