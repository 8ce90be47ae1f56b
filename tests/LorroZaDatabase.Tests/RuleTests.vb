Imports Sydatra.Core.Security
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Rules

''' <summary>
''' Rule scripts as the rule service and the rules engine read and write them: saved with their content and tags,
''' found by name whatever its case, the calls between scripts read from the content, and the built-in event
''' scripts that the install seeds.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Every test instance calls this, but the install happens once.
    ''' </summary>
    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub AScriptIsSavedAndTheScriptsItCallsAreFound()
        Using CurrentUser.AsSystem()
            Dim callerID As Guid, calledID As Guid
            Using New DataSession
                Dim called As New RuleScript("Shared Checks") With {.Category = "Tests"}
                called.SetStringContent("<rules><alert text=""checked""/></rules>")
                called.Persist()
                Dim caller As New RuleScript("Order Checks") With {.Category = "Tests"}
                caller.SetStringContent("<rules><include name=""shared checks""/></rules>")
                caller.Tags.Add("orders")
                caller.Persist()
                callerID = caller.Id
                calledID = called.Id
            End Using

            Using New DataSession
                Dim caller = RuleScript.Load("ORDER CHECKS")
                Assert.Equal(callerID, caller.Id)
                Assert.Contains("include", caller.GetStringContent())
                Assert.Contains("orders", caller.Tags)
                Assert.True(RuleScript.Exists("order checks"))
                Assert.False(RuleScript.Exists("no such script"))

                ' Single throws unless exactly one reference comes back. The caller must therefore
                ' point to the called script and to nothing else.
                Assert.Equal(calledID, RuleScript.GetReferencesToScripts(callerID).Single().ID)
                ' This is the same link read from the other end: the called script's only referrer
                ' is the caller.
                Assert.Equal(callerID, RuleScript.GetReferencesFromScripts(calledID).Single().ID)
                ' The called script is referenced from another rule script, so its reference types
                ' read as RuleScript.
                Assert.Equal(RuleScript.ReferenceType.RuleScript, RuleScript.Load(calledID).GetReferenceTypes())
                ' ListRoots returns the caller, which no script includes, and leaves out the
                ' called script, which is included.
                Dim roots = RuleScript.ListRoots().Select(Function(s) s.Id).ToList()
                Assert.Contains(callerID, roots)
                Assert.DoesNotContain(calledID, roots)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TheEventScriptsAreInstalledBuiltIn()
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' Event scripts are loaded by their event rather than by a name.
                Dim script = RuleScript.Load(RuleEvent.Entity.Edit)
                Assert.True(script.IsBuiltIn)
                ' The install seeds these scripts as built-in and with no content.
                Assert.False(script.HasContent)
                ' This passes when ListEvents holds the loaded object or one equal to it.
                Assert.Contains(script, RuleScript.ListEvents())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TagsExpressionsAndVariablesAreSavedAndFoundByName()
        Using CurrentUser.AsSystem()
            Using New DataSession
                Call New LorroZa.Core.Tags.Tag("Approved").Persist()
                ' The expression's text is "Approved", which names the tag saved on the line
                ' above.
                Call New LorroZa.Core.Expressions.NamedExpression("Is Approved", Nothing, "Approved").Persist()
                Dim var As New LorroZa.Core.Variables.SystemVariable("Limit", LorroZa.Services.Variables.VariableType.Number, "10")
                var.Persist()
            End Using

            Using New DataSession
                Assert.True(LorroZa.Core.Tags.Tag.Exists("APPROVED"))
                Assert.Contains("Approved", LorroZa.Core.Tags.Tag.GetTagSet())
                Dim expr = LorroZa.Core.Expressions.NamedExpression.Load("is approved")
                ' The tag set holds "approved" in lower case while the expression names
                ' "Approved", and the expression still evaluates to True.
                Assert.True(expr.Evaluate(New LorroZa.Core.Expressions.ExpressionContext(New LorroZa.Core.Tags.TagSet From {"approved"})))
                Dim var = LorroZa.Core.Variables.SystemVariable.Load("limit")
                ' SetValue returns True for "12". Nothing has referenced the variable, so
                ' IsReferenced is False.
                Assert.True(var.SetValue("12"))
                Assert.False(var.IsReferenced())
            End Using

            Using New DataSession
                Dim var = LorroZa.Core.Variables.SystemVariable.Load("Limit")
                ' A fresh session reads the saved value of 12. The previous:=True call on the next
                ' line still returns the first value, 10.
                Assert.Equal(12D, var.GetDecimalValue())
                Assert.Equal(10D, var.GetDecimalValue(previous:=True))
            End Using
        End Using
    End Sub

End Class
