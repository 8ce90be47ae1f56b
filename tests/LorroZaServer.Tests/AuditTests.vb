Imports Sydatra.Core.Security
Imports Sydatra.Data.Audit
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Rules
Imports LorroZa.Services.Security
Imports LorroZa.Services.Views

''' <summary>
''' The audit trail while it is on (AuditEngine runs the [log] procedures of the installed database): a rule
''' script's history read back through the rule service and the built-in view RuleScriptHistory; a group's row
''' under [log].[AuditIdentity]; and the view
''' service's list of every built-in view.
''' </summary>
Public Class AuditTests

    ''' <summary>
    ''' Server.Init and QueryConfiguration.Init run for each test instance, before any client call
    ''' or palette query.
    ''' </summary>
    Public Sub New()
        Server.Init()
        QueryConfiguration.Init()
    End Sub

    <Fact>
    Public Sub ARuleScriptSavedTwiceHasItsHistory()
        ' The random suffix keeps this script apart from rows that earlier runs left in the same
        ' database.
        Dim name = "Audited" & Guid.NewGuid().ToString("N").Substring(0, 8)
        AuditEngine.IsEnabled = True
        Try
            ' The calls run as admin, which is why the newest history entry shows "admin" as its
            ' user.
            Using CurrentUser.AsUser("admin")
                Dim client As New RuleServiceClient()
                Dim added = client.AddScript(New RuleScriptDTO With {.Name = name})
                Assert.False(added.HasError, added.Error?.Message)
                Dim id = added.Data.Value
                ' Each save first loads the latest copy of the script, then replaces its content,
                ' giving two updates after the insert.
                For Each body In {"<rules><!-- one --></rules>", "<rules><!-- two --></rules>"}
                    Dim script = client.LoadScript(id, False).Data
                    script.Content = body
                    Dim saved = client.SaveScript(script, False)
                    Assert.False(saved.HasError, saved.Error?.Message)
                Next

                ' The insert and both updates, newest first; each holds the content as it was saved.
                Dim history = client.GetAuditHistory(id, 10)
                Assert.False(history.HasError, history.Error?.Message)
                ' Three entries mean the insert plus the two updates. Count and Items agree
                ' because the limit of 10 is above 3.
                Assert.Equal(3, history.Data.Count)
                Assert.Equal(3, history.Data.Items.Count)
                Assert.Equal("admin", history.Data.Items(0).UserName)
                ' Entry 0 is the newest and holds "two". Entry 1 holds "one", which shows each
                ' entry keeps the content as it was saved then.
                Dim content = client.GetAuditContent(history.Data.Items(0).AuditID)
                Assert.Contains("two", content.Data.Content)
                Assert.Contains("one", client.GetAuditContent(history.Data.Items(1).AuditID).Data.Content)

                Dim resp = New ViewServiceClient().GetViewStateID(Views.Builtin.RULE_SCRIPT_HISTORY)
                Assert.False(resp.HasError, resp.Error?.Message)
                Using New DataSession
                    ' The state id returned by the view service is parsed into a map. Its ViewID
                    ' loads the view, and the state built from the map makes the query that runs
                    ' here.
                    Dim map As New ViewStateIDProvider(resp.Data)
                    Dim result = View.Load(map.ViewID.Value).GetState(map).CreateQuery().Execute(0, 0)
                    ' Column 1 of each row holds the script name. The three rows for this name
                    ' match the three history entries.
                    Assert.Equal(3, result.Rows.Where(Function(r) name.Equals(r(1))).Count())
                End Using
            End Using
        Finally
            AuditEngine.IsEnabled = False
        End Try
    End Sub

    <Fact>
    Public Sub AnAddedGroupIsAuditedUnderIdentity()
        Dim name = "AuditedGroup" & Guid.NewGuid().ToString("N").Substring(0, 8)
        AuditEngine.IsEnabled = True
        Try
            Using CurrentUser.AsUser("admin")
                Dim added = New GroupServiceClient().AddGroup(New GroupDTO With {.Name = name, .Description = "audited"})
                Assert.False(added.HasError, added.Error?.Message)
            End Using
        Finally
            ' Auditing is switched off before the log table is read, so the check itself adds no
            ' audit rows.
            AuditEngine.IsEnabled = False
        End Try
        Using New DataSession
            ' The added group is read back from [log].[Identity] by its unique name. UniqueResult
            ' returns the row as an Object array.
            Dim row = CType(CurrentSession.CreateSQLQuery("SELECT [AuditEvent], [IdentityClass], [desc], [RowCreatedBy] FROM [log].[Identity] WHERE [name] = :name") _
                .SetString("name", name).UniqueResult(), Object())
            ' The test expects AuditEvent 1, the class "Group", the description given and admin as
            ' the creator.
            Assert.Equal(New Object() {1, "Group", "audited", "admin"}, row)
        End Using
    End Sub

    <Fact>
    Public Sub TheViewServiceFindsEveryBuiltInView()
        Using CurrentUser.AsUser("admin")
            Dim resp = New ViewServiceClient().GetViewStateIDs()
            Assert.False(resp.HasError, resp.Error?.Message)
            ' The service lists 51 built-in views, and each one must have a state id that is not
            ' empty.
            Assert.Equal(51, resp.Data.Count)
            Assert.All(resp.Data.Values, Sub(v) Assert.False(String.IsNullOrEmpty(v)))
        End Using
    End Sub

End Class
