Imports System.IO
Imports System.Threading
Imports Aspose.Cells
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core.DataLoader
Imports LorroZa.Core.Security
Imports LorroZa.Services.DataLoader

''' <summary>
''' A workbook loaded through the data loader's service (its job stored, its task run, its output kept), as the
''' Manage area's data load page hands it in: a "(tabs)" sheet naming a groups sheet.
''' </summary>
Public Class DataLoaderTests

    ''' <summary>
    ''' Guarded by the type's lock, this flag makes the server services register once for the whole
    ''' run, even though each test gets a new instance.
    ''' </summary>
    Private Shared Registered As Boolean

    Public Sub New()
        Installed.Init()
        ' The server's services, as ServiceManager registers them at the start.
        SyncLock GetType(DataLoaderTests)
            If Not Registered Then ServiceManager.InitServices()
            Registered = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds a workbook whose "(tabs)" sheet says, in its second row, that sheet Teams holds
    ''' Groups, with the Skip cell left empty. Each row pair passed in becomes a Name and
    ''' Description row under the header row of Teams.
    ''' </summary>
    Private Shared Function GroupsWorkbook(ParamArray rows()() As String) As Byte()
        Dim wb As New Workbook()
        Dim tabs = wb.Worksheets(wb.Worksheets.Add(SheetType.Worksheet))
        tabs.Name = "(tabs)"
        tabs.Cells(0, 0).PutValue("Skip")
        tabs.Cells(0, 1).PutValue("Name")
        tabs.Cells(0, 2).PutValue("Type")
        tabs.Cells(1, 1).PutValue("Teams")
        tabs.Cells(1, 2).PutValue("Groups")

        Dim teams = wb.Worksheets(wb.Worksheets.Add(SheetType.Worksheet))
        teams.Name = "Teams"
        teams.Cells(0, 0).PutValue("Name")
        teams.Cells(0, 1).PutValue("Description")
        For i = 0 To rows.Length - 1
            teams.Cells(i + 1, 0).PutValue(rows(i)(0))
            teams.Cells(i + 1, 1).PutValue(rows(i)(1))
        Next

        Using stream As New MemoryStream()
            ' The workbook is saved as xlsx into memory, and those bytes are what the service
            ' receives.
            wb.Save(stream, SaveFormat.Xlsx)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>Hands the workbook to the service, waits for its task and returns the job's id.</summary>
    Private Shared Function Load(content As Byte()) As Guid
        ' The request carries the file name and bytes; the response's TaskID is the task's id and
        ' also the id the job is loaded by.
        Dim resp = New DataLoaderServiceClient().CreateJob(New DataLoaderRequest With {.Name = "teams.xlsx", .Content = content})
        Assert.False(resp.HasError, resp.Error?.Message)
        Dim id = resp.Data.TaskID
        ' Polls for up to 30 seconds until the task stops being active; if it is still active
        ' then, the test fails here.
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(id), 30000))
        Return id
    End Function

    <Fact>
    Public Sub AGroupsSheetIsLoadedIntoGroups()
        Using CurrentUser.AsUser("admin")
            ' Passing Nothing for the second row tests a group loaded without a description.
            Dim content = GroupsWorkbook({"Loaded Red", "The red team"}, {"Loaded Blue", Nothing})

            Dim id = Load(content)
            Using New DataSession
                Dim job = DataLoaderJob.Load(id)
                Assert.Equal(DataLoaderStatus.Success, job.JobStatus)
                Assert.Equal("teams.xlsx", job.SourceName)
                Assert.NotNull(job.DateCompleted)
                ' The stored source is byte for byte the workbook handed in.
                Assert.Equal(content, job.GetSource())
                Assert.True(job.HasOutput())

                Assert.Equal("The red team", Group.LoadByName("Loaded Red").Description)
                Assert.NotNull(Group.LoadByName("Loaded Blue"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ABadRowIsMarkedInTheOutputAndNothingIsLoaded()
        Using CurrentUser.AsUser("admin")
            ' The 300-character name is over the 255 limit. Although the first row is valid, the
            ' load keeps neither row.
            Dim content = GroupsWorkbook({"Unloaded Green", "Fine"}, {New String("x"c, 300), "Too long a name"})

            Dim id = Load(content)
            Using New DataSession
                Dim job = DataLoaderJob.Load(id)
                Assert.Equal(DataLoaderStatus.Warnings, job.JobStatus)

                Using stream As New MemoryStream(job.GetOutput())
                    Dim output = New Workbook(stream).Worksheets("Teams")
                    ' Row 0 holds the header, so (2, 0) is the name cell of the second data row,
                    ' and the valid first row at (1, 0) carries no note.
                    Assert.Equal("Name has more than 255 characters!", output.Comments(2, 0).Note)
                    Assert.Null(output.Comments(1, 0))
                End Using
                Assert.Null(Group.LoadByName("Unloaded Green"))
            End Using
        End Using
    End Sub

End Class
