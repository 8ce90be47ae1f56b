Imports System.Threading
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Collections
Imports LorroZa.Core
Imports LorroZa.Core.Processes
Imports LorroZa.Services.Processes
Imports LorroZa.Services.RecycleBin

''' <summary>
''' Processes designed through the process services' clients (Manage and Hub designers), an entity moved
''' through one by a decision (Hub), and entities purged from the recycle bin with what references them.
''' </summary>
Public Class ProcessServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>An entity type of its own and one entity of it for each name.</summary>
    Private Shared Function AddEntities(ParamArray names As String()) As (TypeID As Integer, IDs As Integer())
        ' The "proc." prefix with a fresh GUID gives each call its own entity type, so the lookups
        ' by custom ID below match only what this call made.
        Dim customID = "proc." & Guid.NewGuid().ToString("N")
        Using New DataSession
            ' The type is written straight to the table as explorable and as a root type, without
            ' going through the services.
            CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable], [IsRoot]) VALUES (:id, 'Deal', 'deal', 1, 1)") _
                .SetString("id", customID).ExecuteUpdate()
            For Each name In names
                ' Each entity takes its type's ID from a subselect on the custom ID, so no ID has
                ' to be read back between inserts.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) SELECT [EntityTypeID], :name, 1 FROM [dbo].[Entity_Type] WHERE [CustomID] = :id") _
                    .SetString("name", name).SetString("id", customID).ExecuteUpdate()
            Next
            Dim typeID = CurrentSession.CreateSQLQuery("SELECT [EntityTypeID] FROM [dbo].[Entity_Type] WHERE [CustomID] = :id").SetString("id", customID).UniqueResult(Of Integer)()
            ' Returns the type ID with the entity IDs in the order of the names given. Single
            ' requires each name to be given once.
            Return (typeID, names.Select(Function(n) EntityBase.Find(customID, n).Single()).ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Fails the test with the service's message when the response carries an error; otherwise it
    ''' unwraps the response's data.
    ''' </summary>
    Private Shared Function Ok(Of T)(resp As Sydatra.Services.ServiceResponse(Of T)) As T
        Assert.False(resp.HasError, resp.Error?.Message)
        Return resp.Data
    End Function

    Private Shared Function AddNode(type As String, parentID As Integer, name As String) As Integer
        ' Each node's icon is derived from its type, such as stage.png. The returned ID is the new
        ' node's object ID, used later as a parent or as the stage, key or decision ID.
        Return Ok(New ProcessServiceClient().AddProcessNode(New ProcessTreeNodeDTO With {.Type = type, .ParentID = parentID, .Name = name, .Icon = type & ".png"})).Value
    End Function

    ''' <summary>A process of one key with the stages Open and Won, the decision Win from Open to Won, two statuses.</summary>
    Private Shared Function AddProcess(typeID As Integer) As (ProcessID As Integer, Open As Integer, Won As Integer, Win As Integer, Active As Integer, Closed As Integer)
        ' The name is padded with spaces, yet the tree loaded later is named "Sales", so the
        ' service trims it.
        Dim procID = Ok(New ProcessServiceClient().AddProcess(New ProcessDTO With {.EntityTypeID = typeID, .Name = "  Sales  "})).Value
        ' Nodes nest as process, key, stage and decision. Open and Won sit under the key and Win
        ' under Open, which makes Win a decision taken from Open.
        Dim keyID = AddNode("key", procID, "Pipeline")
        Dim open = AddNode("stage", keyID, "Open")
        Dim won = AddNode("stage", keyID, "Won")
        Dim win = AddNode("decision", open, "Win")
        Dim statuses = New ProcessStatusServiceClient()
        Dim active = Ok(statuses.AddStatus(New ProcessStatusDTO With {.ProcessID = procID, .Name = "Active", .Icon = "go.png"})).Value
        Dim closed = Ok(statuses.AddStatus(New ProcessStatusDTO With {.ProcessID = procID, .Name = "Closed", .Icon = "stop.png"})).Value
        ' Saving the decision gives it its effect: move to Won, set the status Closed and add the
        ' tag won, with no tags removed.
        Dim saved = New ProcessDecisionServiceClient().SaveDecision(New ProcessDecisionDTO With {
            .ID = win, .Name = "Win", .TargetStageID = won, .NewStatusID = closed,
            .TagsAdded = New StringCollection From {"won"}, .TagsRemoved = New StringCollection})
        Assert.False(saved.HasError, saved.Error?.Message)
        Return (procID, open, won, win, active, closed)
    End Function

    Private Shared Sub Assign(entID As Integer, stageID As Integer, statusID As Integer)
        Using New DataSession
            ' Sets the entity's stage and status through the core objects directly, without a
            ' decision or a rule.
            EntityBase.Load(entID).AssignProcess(ProcessStage.Load(stageID), ProcessStatus.Load(statusID))
        End Using
    End Sub

    <Fact>
    Public Sub AProcessIsDesignedAsATreeAndAnEntitySetInItMovesThroughItsDecisionOnce()
        Using CurrentUser.AsUser("admin")
            Dim ents = AddEntities("Big deal")
            Dim p = AddProcess(ents.TypeID)

            ' The loaded tree mirrors AddProcess: one key, its stages in order, and Win as the
            ' only child of Open.
            Dim tree = Ok(New ProcessServiceClient().LoadProcessTree(p.ProcessID))
            Assert.Equal("Sales", tree.Name)
            Dim key = Assert.Single(tree.Nodes)
            Assert.Equal({"Open", "Won"}, key.Nodes.Select(Function(s) s.Name))
            Assert.Equal(p.Win, Assert.Single(key.Nodes(0).Nodes).ObjectID)
            Dim decision = Ok(New ProcessDecisionServiceClient().LoadDecision(p.Win))
            Assert.Equal("Won", decision.TargetStageName)
            Assert.Equal("Closed", decision.NewStatusName)

            ' The key hides a folder of the type; the stage and the status get the custom IDs a rule names.
            Dim folderID As Integer
            Using New DataSession
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Explorer_Folder] ([Name], [EntityTypeID]) VALUES ('Quotes', :type)").SetInt32("type", ents.TypeID).ExecuteUpdate()
                ' UniqueResult holds because the entity type was created in this test and has only
                ' this folder.
                folderID = CurrentSession.CreateSQLQuery("SELECT [FolderID] FROM [dbo].[Explorer_Folder] WHERE [EntityTypeID] = :type").SetInt32("type", ents.TypeID).UniqueResult(Of Integer)()
            End Using
            Dim keys = New ProcessKeyServiceClient()
            ' Hidden folder IDs are stored with the key and come back unchanged from LoadKey.
            Dim keySaved = keys.SaveKey(New ProcessKeyDTO With {.ID = key.ObjectID, .Name = "Pipeline", .Icon = "key.png", .HiddenFolderIDs = New IntegerCollection From {folderID}})
            Assert.False(keySaved.HasError, keySaved.Error?.Message)
            Assert.Equal({folderID}, Ok(keys.LoadKey(key.ObjectID)).HiddenFolderIDs)
            Dim unique = Guid.NewGuid().ToString("N").Substring(0, 8)
            ' The stage and status custom IDs share the unique suffix, so the rule below names
            ' exactly this stage and this status without clashing with other runs.
            Dim stageSaved = New ProcessStageServiceClient().SaveStage(New ProcessStageDTO With {.ID = p.Open, .Name = "Open", .CustomID = "open." & unique})
            Assert.False(stageSaved.HasError, stageSaved.Error?.Message)
            Assert.False(New ProcessStatusServiceClient().SaveStatus(New ProcessStatusDTO With {.ID = p.Active, .ProcessID = p.ProcessID, .Name = "Active", .Icon = "go.png", .CustomID = "active." & unique}).HasError)

            Dim script = "Assign" & unique
            Dim scriptID = Ok(New LorroZa.Services.Rules.RuleServiceClient().AddScript(New LorroZa.Services.Rules.RuleScriptDTO With {.Name = script})).Value
            Using New DataSession
                ' The rule sets the process by custom IDs. With the suffix 1a2b3c4d it names stage
                ' open.1a2b3c4d and status active.1a2b3c4d, the Open stage and Active status of
                ' this process.
                LorroZa.Core.Rules.RuleScript.Load(scriptID).SetStringContent(String.Format("<rules><set-process stage=""open.{0}"" status=""active.{0}""/></rules>", unique))
            End Using
            ' Running the rule puts the entity at Open, the stage Win belongs to, which must be in
            ' place before the decision can be taken.
            Dim ran = New LorroZa.Services.Rules.RuleServiceClient().ExecuteRules(New LorroZa.Services.Rules.ExecuteRequest With {.ScriptName = script, .EntityID = ents.IDs(0)})
            Assert.False(ran.HasError, ran.Error?.Message)

            Dim req = New ExecuteDecisionRequest With {.EntityID = ents.IDs(0), .DecisionID = p.Win}
            ' The decision moves the entity to Won with status Closed and adds its tag, as the
            ' checks below confirm.
            Dim rsp = Ok(New ProcessDecisionServiceClient().ExecuteDecision(req))
            Assert.False(rsp.HasScriptErrors)
            Using New DataSession
                Dim ent = EntityBase.Load(ents.IDs(0))
                Assert.Equal(p.Won, ent.Process.Stage.Id)
                Assert.Equal(p.Closed, ent.Process.Status.Id)
                Assert.True(ent.Tags.Contains("won"))
            End Using

            ' At Won the decision of Open is no longer one to take.
            Dim again = New ProcessDecisionServiceClient().ExecuteDecision(req)
            ' The refusal comes back as an error in the response rather than as a thrown
            ' exception, so its message is compared directly.
            Assert.Equal("The decision is no longer valid.", again.Error?.Message)
        End Using
    End Sub

    <Fact>
    Public Sub AStageThatADecisionLeadsToAndAProcessThatAnEntityStandsInAreNotDeleted()
        Using CurrentUser.AsUser("admin")
            Dim ents = AddEntities("Small deal")
            Dim p = AddProcess(ents.TypeID)
            Assign(ents.IDs(0), p.Open, p.Active)
            Dim procs = New ProcessServiceClient()

            ' Won is the target of Win, so deleting it is refused with the count of decisions that
            ' point at it.
            Dim stage = procs.DeleteProcessNode(New ProcessTreeNodeDTO With {.Type = "stage", .ObjectID = p.Won})
            Assert.Equal("Proc has decision refs (1).", stage.Error?.Message)
            ' The process is refused too, with the count of entities, while the assigned entity
            ' stands in it.
            Dim proc = procs.DeleteProcess(p.ProcessID)
            Assert.Equal("Proc has entity refs (1).", proc.Error?.Message)

            ' Once the decision is gone, so can Won go; Open stays, with no decision left under it.
            Assert.False(procs.DeleteProcessNode(New ProcessTreeNodeDTO With {.Type = "decision", .ObjectID = p.Win}).HasError)
            Assert.False(procs.DeleteProcessNode(New ProcessTreeNodeDTO With {.Type = "stage", .ObjectID = p.Won}).HasError)
            ' Single on the process's nodes requires the one key, and Assert.Single then requires
            ' Open to be that key's only stage left.
            Dim open = Assert.Single(Ok(procs.LoadProcessTree(p.ProcessID)).Nodes.Single().Nodes)
            Assert.Equal(p.Open, open.ObjectID)
            Assert.Empty(open.Nodes)
        End Using
    End Sub

    ''' <summary>
    ''' Purges one entity through the recycle bin service, passing removeReferences as
    ''' RemoveActiveReferences. It then waits up to 15 seconds for the task and returns the task's
    ''' status.
    ''' </summary>
    Private Shared Function Purge(id As Integer, removeReferences As Boolean) As Sydatra.Services.Tasks.TaskStatusDTO
        Dim task = Ok(New RecycleBinServiceClient().PurgeEntities(New PurgeRequest With {.EntityIds = New List(Of Integer) From {id}, .RemoveActiveReferences = removeReferences}))
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(task.TaskID), 15000))
        Return ServiceTask.GetTask(task.TaskID).GetTaskStatus()
    End Function

    <Fact>
    Public Sub AnEntityIsPurgedWithItsProcessOnlyOnceAnActiveEntityNoLongerReferencesIt()
        Using CurrentUser.AsUser("admin")
            Dim ents = AddEntities("Target", "Holder")
            Dim p = AddProcess(ents.TypeID)
            Assign(ents.IDs(0), p.Open, p.Active)
            ' An entity column of the holder's data naming the target, as an extension's table holds it.
            Dim table = "Refs_" & Guid.NewGuid().ToString("N")
            Using New DataSession
                ' The holder's row points at the target through Target, the reference the purge
                ' has to deal with. RowChangedBy and RowChangedDate are where the purge records
                ' who changed the row, as checked further down.
                CurrentSession.CreateSQLQuery("CREATE TABLE [dbo].[" & table & "] ([RowID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, " &
                    "[EntityID] INT NOT NULL REFERENCES [dbo].[Entity] ([EntityID]), [Target] INT NULL REFERENCES [dbo].[Entity] ([EntityID]), " &
                    "[RowChangedBy] NVARCHAR(50) NULL, [RowChangedDate] DATETIME NULL)").ExecuteUpdate()
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[" & table & "] ([EntityID], [Target]) VALUES (:holder, :target)") _
                    .SetInt32("holder", ents.IDs(1)).SetInt32("target", ents.IDs(0)).ExecuteUpdate()
            End Using
            Try
                ' Deleting first puts the target in the recycle bin, where the purges below act on
                ' it.
                Dim sent = New RecycleBinServiceClient().DeleteEntities(New DeleteRequest With {.EntityIds = New List(Of Integer) From {ents.IDs(0)}})
                Assert.False(sent.HasError, sent.Error?.Message)
                ' The delete also runs as a task. Waiting for it keeps the purge from starting
                ' before the entity is in the bin.
                Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(sent.Data.TaskID), 15000))

                ' The holder is active: without leave to remove its reference the target stays.
                Purge(ents.IDs(0), False)
                Using New DataSession
                    Assert.True(EntityBase.Exists(ents.IDs(0)))
                End Using

                ' With leave to remove references, the purge succeeds.
                Assert.False(Purge(ents.IDs(0), True).Failed)
                Using New DataSession
                    Assert.False(EntityBase.Exists(ents.IDs(0)))
                    ' The purge removes the target's process assignment along with the entity.
                    ' COUNT_BIG returns a 64-bit count, hence the Long comparison.
                    Assert.Equal(0L, CurrentSession.CreateSQLQuery("SELECT COUNT_BIG(*) FROM [dbo].[Entity_Process] WHERE [EntityID] = :id").SetInt32("id", ents.IDs(0)).UniqueResult(Of Long)())
                    Dim row = CurrentSession.CreateSQLQuery("SELECT [Target], [RowChangedBy] FROM [dbo].[" & table & "]").List(Of Object())().Single()
                    ' The holder's reference is cleared rather than its row deleted, and the row
                    ' is stamped with the current user.
                    Assert.Null(row(0))
                    Assert.Equal("admin", row(1))
                End Using
            Finally
                Using New DataSession
                    ' The table is dropped whether the test passes or fails, so no table outlives
                    ' the test.
                    CurrentSession.CreateSQLQuery("DROP TABLE [dbo].[" & table & "]").ExecuteUpdate()
                End Using
            End Try
        End Using
    End Sub

End Class
