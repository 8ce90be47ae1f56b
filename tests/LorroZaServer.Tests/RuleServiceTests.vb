Imports System.Threading
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Collections
Imports LorroZa.Services.Rules
Imports LorroZa.Services.Expressions

''' <summary>
''' Rule scripts, their tags and the tag expressions through the clients of LorroZaServices, on the installed database.
''' </summary>
Public Class RuleServiceTests

    ''' <summary>
    ''' Runs before every test so that the service clients have a running server.
    ''' </summary>
    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' Adds 8 hex digits of a new GUID, such as "Tag3f9a01bc", so tags, scripts and expressions
    ''' never clash with earlier runs.
    ''' </summary>
    Private Shared Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub ARenamedOrDeletedTagFollowsItsScriptsAndTheExpressionCheck()
        Using CurrentUser.AsUser("admin")
            ' Two different names: the tag starts as oldName and is renamed to newName.
            Dim oldName = Unique("Tag"), newName = Unique("Tag")
            Dim tag = New RuleScriptTagServiceClient().AddTag(New RuleScriptTagDTO With {.Name = oldName, .Color = "#FF8000"})
            Assert.False(tag.HasError, tag.Error?.Message)
            Dim tagID = tag.Data.Value
            Dim script = New RuleServiceClient().AddScript(New RuleScriptDTO With {.Name = Unique("Script")})
            Assert.False(script.HasError, script.Error?.Message)
            Dim scriptID = script.Data.Value
            ' The tag is attached to the script by name. The expression check accepts the bare
            ' name while the tag has it.
            Assert.False(New RuleScriptTagServiceClient().AddScriptTags(scriptID, New StringCollection From {oldName}).HasError)
            Assert.False(New RuleScriptTagServiceClient().ValidateExpression(oldName).HasError)

            ' Saving with the same ID and a new name renames the tag rather than adding another
            ' one.
            Dim saved = New RuleScriptTagServiceClient().SaveTag(New RuleScriptTagDTO With {.ID = tagID, .Name = newName, .Color = "#FF8000"})
            Assert.False(saved.HasError, saved.Error?.Message)

            ' The script's only tag now reports newName, so the rename reaches the scripts that
            ' carry the tag.
            Dim tags = New RuleScriptTagServiceClient().GetScriptTags(New GuidCollection From {scriptID})
            Assert.Equal(newName, tags.Data.Single().Name)
            Assert.False(New RuleScriptTagServiceClient().ValidateExpression(newName).HasError)
            ' newName alone passes, so the refusal with code 4 comes from the oldName part: the
            ' old name is no longer known.
            Dim refused = New RuleScriptTagServiceClient().ValidateExpression(newName & " and " & oldName)
            Assert.Equal(4, refused.Error.Code)

            ' Deleted: taken off its scripts, and no longer known to the expression check.
            Dim id = New RuleScriptTagServiceClient().DeleteTags(New GuidCollection From {tagID}).Data.TaskID
            ' Tag deletion runs as a task, so the test waits up to 15 seconds for it before
            ' checking its effects.
            Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(id), 15000))
            ' After deletion the script has no tags left at all.
            Assert.Empty(New RuleScriptTagServiceClient().GetScriptTags(New GuidCollection From {scriptID}).Data)
            ' The deleted name is refused with the same code 4 as an unknown name.
            Assert.Equal(4, New RuleScriptTagServiceClient().ValidateExpression(newName).Error?.Code)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingScriptsKeepsTheOnesAnotherScriptCalls()
        ' The name is kept because the caller's include refers to the called script by name, not
        ' by ID.
        Dim calledName = Unique("Called")
        Using CurrentUser.AsUser("admin")
            Dim called = New RuleServiceClient().AddScript(New RuleScriptDTO With {.Name = calledName}).Data.Value
            Dim caller = New RuleServiceClient().AddScript(New RuleScriptDTO With {.Name = Unique("Caller")}).Data.Value
            Using New DataSession
                ' The include makes the caller depend on the called script, which is what protects
                ' the called script from deletion.
                LorroZa.Core.Rules.RuleScript.Load(caller).SetStringContent("<rules><include name=""" & calledName & """/></rules>")
            End Using

            Dim req As New DeleteRulesRequest
            req.ScriptIDs.Add(called)
            ' The task itself finishes, but it keeps the called script. It reports why in a
            ' message whose tail is compared below.
            Dim id = New RuleServiceClient().DeleteScripts(req).Data.TaskID
            Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(id), 15000))
            Dim messages = ServiceTask.GetTask(id).GetTaskStatus().Messages.Select(Function(m) m.Message).ToList()
            Assert.Contains(messages, Function(m) m.EndsWith("because it is referenced by another rule script."))
            Assert.False(New RuleServiceClient().LoadScript(called, False).HasError)

            ' The same request object is reused after clearing, so only the caller is deleted the
            ' second time.
            req.ScriptIDs.Clear()
            req.ScriptIDs.Add(caller)
            id = New RuleServiceClient().DeleteScripts(req).Data.TaskID
            Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(id), 15000))
            ' Nothing references the caller, so this time the delete goes through and loading it
            ' fails.
            Assert.True(New RuleServiceClient().LoadScript(caller, False).HasError)
        End Using
    End Sub

    <Fact>
    Public Sub ASyncActionInAScriptAsksForWindowsAuthentication()
        Dim name = Unique("Sync")
        Using CurrentUser.AsUser("admin")
            Dim script = New RuleServiceClient().AddScript(New RuleScriptDTO With {.Name = name}).Data.Value
            Using New DataSession
                ' The script holds only the sync-groups action.
                LorroZa.Core.Rules.RuleScript.Load(script).SetStringContent("<rules><sync-groups/></rules>")
            End Using

            ' The script is run by name.
            Dim resp = New RuleServiceClient().ExecuteRules(New ExecuteRequest With {.ScriptName = name})

            ' Compiled (the action is registered) and refused when run: the installation signs in locally.
            Assert.Equal(1, resp.Error.Code)
            ' Both the code and the exact text are checked. Code 1 alone would not tell this
            ' refusal apart from a failure to compile.
            Assert.Equal("Windows Authentication is required.", resp.Error.Message)
        End Using
    End Sub

    <Fact>
    Public Sub AnExpressionOverExistingTagsIsAddedAndReadBackByName()
        Using CurrentUser.AsUser("admin")
            ' A plain tag through the tag service, and an expression name, both made unique with
            ' the GUID suffix.
            Dim tag = Unique("Tag"), name = Unique("Expr")
            Assert.False(New LorroZa.Services.Tags.TagServiceClient().AddTag(New LorroZa.Services.Tags.TagDTO With {.Name = tag}).HasError)
            ' The expression's text is just the tag's name, which is valid because the tag exists.
            Dim added = New ExpressionServiceClient().AddExpression(New ExpressionDTO With {.Name = name, .Text = tag})
            Assert.False(added.HasError, added.Error?.Message)

            ' Loading by the upper-cased name, such as "EXPR3F9A01BC" for "Expr3f9a01bc", returns
            ' the same ID, so the lookup by name ignores case.
            Assert.Equal(added.Data, New ExpressionServiceClient().LoadExpression(name.ToUpper()).Data.ID)
            ' The text names a tag that was never added, so the expression is refused.
            Assert.True(New ExpressionServiceClient().AddExpression(New ExpressionDTO With {.Name = Unique("Expr"), .Text = Unique("Tag")}).HasError)
        End Using
    End Sub

    <Fact>
    Public Sub TheTagsOfAnUnknownScriptAreRefusedAsNotFound()
        Using CurrentUser.AsUser("admin")
            ' A new GUID matches no script, so the lookup must fail with code 6 instead of
            ' returning an empty list.
            Dim tags = New RuleScriptTagServiceClient().GetScriptTags(New GuidCollection From {Guid.NewGuid()})
            Assert.True(tags.HasError)
            Assert.Equal(6, tags.Error.Code)
        End Using
    End Sub

    <Fact>
    Public Sub AFormattedScriptKeepsNoBlankLine()
        ' The input has a blank line between <a/> and <b/> and uses CRLF line endings.
        Dim script = "<script>" & vbCrLf & "  <a/>" & vbCrLf & vbCrLf & "  <b/>" & vbCrLf & "</script>"
        Dim formatted = LorroZa.Server.Services.Rules.ScriptFormatter.Format(script)
        ' The formatter rewrites elements, and the output writes the empty element as "<b />".
        Assert.Contains("<b />", formatted)
        ' No two line feeds in a row, with or without a carriage return between them, so the blank
        ' line is gone whichever line ending the formatter writes.
        Assert.DoesNotContain(vbLf & vbLf, formatted)
        Assert.DoesNotContain(vbLf & vbCrLf, formatted)
    End Sub

    <Fact>
    Public Sub AnUnknownExpressionIsRefusedAndTheFolderKeepsItsOwn()
        Using CurrentUser.AsUser("admin")
            Dim tag = Unique("Tag")
            Assert.False(New LorroZa.Services.Tags.TagServiceClient().AddTag(New LorroZa.Services.Tags.TagDTO With {.Name = tag}).HasError)
            Dim expr = New ExpressionServiceClient().AddExpression(New ExpressionDTO With {.Name = Unique("Expr"), .Text = tag})
            Assert.False(expr.HasError, expr.Error?.Message)
            ' A named tuple carries the type's ID and its root folder's ID out of the data
            ' session.
            Dim type As (ID As Integer, RootID As Integer)
            Using New DataSession
                Dim et = LorroZa.Core.EntityType.Create("test." & Guid.NewGuid().ToString("N"), "customer", "Customer")
                type = (et.Id, et.RootFolder.Id)
            End Using
            ' A canvas folder under the type's root folder; the expressions are assigned to it.
            Dim folder = New LorroZa.Services.Explorer.Model.ExplorerModelServiceClient().AddFolder(New LorroZa.Services.Explorer.Model.AddFolderRequest With {.ParentID = type.RootID, .Name = "Letters", .IsActive = True, .FormTypeID = "canvas"})
            Assert.False(folder.HasError, folder.Error?.Message)
            ' Builds a one-item assignment of the given expression ID to this folder, so a known
            ' and an unknown ID go through the same call.
            Dim assign = Function(id As Guid) New ExpressionServiceClient().AssignExpressions(New ExpressionAssignmentCollection From {New ExpressionAssignmentDTO With {.FolderID = folder.Data.Value, .ExpressionID = id}})
            Assert.False(assign(expr.Data.Value).HasError)

            ' A new GUID names no expression, so the assignment is refused.
            Assert.True(assign(Guid.NewGuid()).HasError)
            ' The folder still has exactly one expression, the first one, so the refused call
            ' neither replaced nor added anything.
            Assert.Equal(expr.Data, New ExpressionServiceClient().GetFolderExpressions(type.ID, Nothing).Data.Single().ExpressionID)
        End Using
    End Sub

End Class
