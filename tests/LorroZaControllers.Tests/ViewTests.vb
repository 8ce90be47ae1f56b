Imports Newtonsoft.Json.Linq
Imports NPOI.XSSF.UserModel
Imports Sydatra.Core.Security
Imports LorroZa.Models
Imports LorroZa.Models.Views
Imports ViewColumnsController = LorroZa.Client.Shared.Web.ViewColumnsController
Imports SharedViewController = LorroZa.Client.Shared.Web.ViewController
Imports LorroZa.Web.Hub.Controllers
Imports Filter = LorroZa.Models.View.Filters.Filter

''' <summary>
''' A user's view of an entity type's entities, as the Hub shows it: exported to a workbook (behind the licence
''' check), and personalised through the column, filter and anchor controllers of the Hub and the Shared area,
''' each change kept in the user's view state and seen in the view's next query.
''' </summary>
Public Class ViewTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' A new entity type (its list view made by the entity type service) with the named entities, and the user's
    ''' state of that view as the client names it.
    ''' </summary>
    Private Shared Function NewTypeView(token As String, ParamArray names As String()) As (TypeID As Integer, ViewStateId As String)
        Using CurrentUser.AsUser("admin")
            Dim added = New LorroZa.Services.EntityTypes.EntityTypeServiceClient().AddEntityType(
                New LorroZa.Services.EntityTypes.EntityTypeDTO With {.CustomID = "ledger." & Guid.NewGuid().ToString("N"), .Name = "Ledger " & token, .Icon = "book"})
            Assert.False(added.HasError, added.Error?.Message)
            Using New DataSession
                For Each name In names
                    CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, :name, 1)") _
                        .SetInt32("type", added.Data.Value).SetString("name", name).ExecuteUpdate()
                Next
                Return (added.Data.Value, QueryUtility.GetViewStateId(LorroZa.Core.EntityType.Load(added.Data.Value).View.Id))
            End Using
        End Using
    End Function

    ''' <summary>The administrator's state of the entities' view ("EntityManager").</summary>
    Private Shared Function EntitiesViewStateId() As String
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                Return QueryUtility.GetViewStateId("EntityManager")
            End Using
        End Using
    End Function

    Private Shared Function Rows(viewStateId As String) As String()
        Dim result = JObject.Parse(Host.Invoke(New ViewController(), "Query", "admin", New With {viewStateId, .page = 1, .take = 20}, "POST", New Server.BehindLicenceCheck))
        Return result("data").Select(Function(r) r("ObjectName").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub AViewIsExportedToAWorkbookWithItsTitleAndRows()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim view = NewTypeView(token, "North " & token, "South " & token)

        Host.Invoke(New ViewController(), "Export", "admin", New With {view.ViewStateId, .format = True, .title = "Ledgers " & token}, invoker:=New Server.BehindLicenceCheck)

        Dim sheet = New XSSFWorkbook(New IO.MemoryStream(Host.Body)).GetSheetAt(0)
        Dim texts = Enumerable.Range(0, sheet.LastRowNum + 1).Select(Function(i) sheet.GetRow(i)).Where(Function(r) r IsNot Nothing) _
            .SelectMany(Function(r) r.Cells).Where(Function(c) c.CellType = NPOI.SS.UserModel.CellType.String).Select(Function(c) c.StringCellValue).ToList()
        Assert.Contains("Ledgers " & token, texts)
        Assert.Contains("North " & token, texts)
        Assert.Contains("South " & token, texts)
    End Sub

    <Fact>
    Public Sub AColumnItsWidthAnInlineFilterAndTheAnchorAreKeptInTheUsersViewState()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        NewTypeView(token, "North " & token, "South " & token)
        Dim archive = NewTypeView(token & "a", "North " & token & " archive")
        Dim id = EntitiesViewStateId()

        Host.Invoke(New ViewColumnController(), "AddToDesign", "admin", New With {.viewStateId = id, .additions = New List(Of String) From {"d0_general_TypeName"}, .columnId = "ObjectName", .insertAfter = True})
        Host.Invoke(New ViewColumnController(), "SetWidth", "admin", New With {.viewStateId = id, .columnId = "ObjectName", .width = 240}, "POST")
        Dim design = JObject.Parse(Host.Invoke(New ViewColumnsController(), "GetDesign", "admin", New With {.viewStateId = id}))
        Assert.Equal({"ObjectName", "d0_general_TypeName"}, design("columns").Take(2).Select(Function(c) c("ID").ToString()))
        Assert.Equal(240, design("columns")(0)("Width").ToObject(Of Integer)())

        Host.Invoke(New ViewFilterController(), "AddInline", "admin", New With {.viewStateId = id,
            .model = New Filter With {.Id = "ObjectName", .Inline = True, .Operator = LorroZa.Core.Queries.FilterOperator.Contains, .Value = "North " & token}}, "POST")
        Assert.Equal({"North " & token, "North " & token & " archive"}, Rows(id).OrderBy(Function(n) n))

        ' Anchored on the archive's type, the view shows that type's entities only, still filtered.
        Dim anchor As New AnchorInfo
        anchor.EntityTypes.Add(New AnchorTargetModel With {.Targets = New List(Of Integer) From {archive.TypeID}})
        Host.Invoke(New ViewAnchorController(), "Update", "admin", New With {.viewStateId = id, .data = anchor}, "POST")
        Assert.Equal({"North " & token & " archive"}, Rows(id))
        Assert.Equal("Ledger " & token & "a", JObject.Parse(Host.Invoke(New ViewColumnsController(), "GetDesign", "admin", New With {.viewStateId = id}))("anchors")(0)("Name").ToString())
    End Sub

    ''' <summary>The column finder's options (condensed results, included categories, matched names) read back as the user set them.</summary>
    <Fact>
    Public Sub TheColumnFinderSettingsAreReadBackAsSet()
        Host.Invoke(New SharedViewController(), "SetColumnFinderSettings", "admin",
                    New With {.args = New SharedViewController.ColumnFinderSettingUIO With {.Condense = True, .Include = 56, .Search = 3}}, "POST")

        Dim settings = JObject.Parse(Host.Invoke(New SharedViewController(), "GetColumnFinderSettings", "admin"))
        Assert.Equal((True, 56, 3), (settings("Condense").ToObject(Of Boolean)(), settings("Include").ToObject(Of Integer)(), settings("Search").ToObject(Of Integer)()))
    End Sub

    ''' <summary>A filter's value is checked against its column's kind: text that is no date is refused for a date column.</summary>
    <Fact>
    Public Sub AFilterValueThatIsNoDateIsRefusedForADateColumn()
        Dim id = EntitiesViewStateId()
        Dim filter = Function(value As String) New Filter With {.Id = "d0_general_CreatedDate", .Operator = LorroZa.Core.Queries.FilterOperator.GE, .Value = value}

        Host.Invoke(New ViewFilterController(), "Validate", "admin", New With {.viewStateId = id, .filter = filter("2020-01-01")}, "POST")
        Dim refused = Assert.ThrowsAny(Of Exception)(Sub() Host.Invoke(New ViewFilterController(), "Validate", "admin", New With {.viewStateId = id, .filter = filter("not a date")}, "POST"))
        Assert.Contains("Value is not a valid date.", refused.Message)
    End Sub

End Class
