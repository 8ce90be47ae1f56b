Imports Sydatra.Rules.Internals

''' <summary>
''' Rule scripts compiled by RuleEngine.Compile and run by RuleSet.Execute against a Context, as the
''' server runs form scripts, jobs and scripts started on demand.
''' </summary>
Public Class RuleScriptTests

    ''' <summary>
    ''' The shared engine has aliases enabled, which AliasesExpandInAttributes needs.
    ''' ScriptErrorTests also compiles and runs through it.
    ''' </summary>
    Friend Shared ReadOnly Engine As New RuleEngine(New CompilerOptions With {.IsAliasEnabled = True})

    ''' <summary>
    ''' The source has no id and the name "test", which ScriptErrorTests later finds in the
    ''' exception's SCRIPT_NAME tag.
    ''' </summary>
    Friend Shared Function Compile(script As String) As RuleSet
        Return Engine.Compile(New RuleSource(Nothing, "test", script))
    End Function

    ''' <summary>
    ''' Wraps the script in a rules root, makes a fresh Context if none is given, and returns the
    ''' context so a test can read its alerts, errors and values.
    ''' </summary>
    Friend Shared Function Run(script As String, Optional ctx As Context = Nothing) As Context
        ctx = If(ctx, New Context())
        Compile("<rules>" & script & "</rules>").Execute(ctx)
        Return ctx
    End Function

    <Fact>
    Public Sub ContextVariableKeepsTheHostsValueAndHandsBackTheResult()
        Dim ctx As New Context()
        ' The host sets total to 4 first. The context="true" variable keeps that value, so adding
        ' 3 gives 7 in the alert, in ctx.Values and as an Integer context variable.
        ctx("total") = 4
        Run("<define-var id=""total"" type=""int"" context=""true""/>
             <set><var id=""total""/><add><var id=""total""/><int value=""3""/></add></set>
             <alert text=""total is {0}""><var id=""total""/></alert>", ctx)

        Assert.Equal(7, ctx.Values.GetValue("total"))
        Assert.Equal({"total is 7"}, ctx.Alerts)
        Assert.Equal(DataType.Integer, ctx.GetContextVariables()("total"))
    End Sub

    <Fact>
    Public Sub UndefiningAContextVariableDropsItsValue()
        ' After undefine-var, x is gone from ctx.Values and is-var is false, so no alert is
        ' raised.
        Dim ctx = Run("<define-var id=""x"" type=""string"" context=""true"" value=""a""/>
                       <undefine-var id=""x""/>
                       <if><condition><is-var id=""x""/></condition><then><alert text=""still defined""/></then></if>")

        Assert.DoesNotContain(ctx.Values, Function(pair) pair.Key = "x")
        Assert.Empty(ctx.Alerts)
    End Sub

    <Fact>
    Public Sub WhileRunsUntilBreakAndIfTakesTheElseBranch()
        ' i goes 1 and 2 through the else branch, giving "pass 1" and "pass 2". At 3, break leaves
        ' the loop long before i < 10 fails, and "after 3" follows.
        Dim ctx = Run("<define-var id=""i"" type=""int"" value=""0""/>
                       <while><condition><lt><var id=""i""/><int value=""10""/></lt></condition><do>
                         <inc><var id=""i""/></inc>
                         <if><condition><eq><var id=""i""/><int value=""3""/></eq></condition>
                           <then><break/></then>
                           <else><alert text=""pass {0}""><var id=""i""/></alert></else></if>
                       </do></while>
                       <alert text=""after {0}""><var id=""i""/></alert>")

        Assert.Equal({"pass 1", "pass 2", "after 3"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub AbortStopsTheWholeScript()
        ' abort ends the whole script and not just the enclosing block, so neither "b" nor "c" is
        ' raised.
        Dim ctx = Run("<block><alert text=""a""/><abort/><alert text=""b""/></block><alert text=""c""/>")

        Assert.Equal({"a"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub FunctionsAndProceduresTakeTheirArguments()
        ' square multiplies its argument n by itself. report passes its own argument, named
        ' report:value, as square's n, so label "four" and value 4 give "four: 16".
        Dim ctx = Run("<define-func id=""square""><mult><arg id=""n""/><arg id=""n""/></mult></define-func>
                       <define-proc id=""report""><alert text=""{0}: {1}""><arg id=""label""/><func id=""square""><arg id=""n""><arg id=""report:value""/></arg></func></alert></define-proc>
                       <proc id=""report""><arg id=""label""><string value=""four""/></arg><arg id=""value""><int value=""4""/></arg></proc>")

        Assert.Equal({"four: 16"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub CatchSeesTheThrownErrorAndFinallyAlwaysRuns()
        ' The inner try has no catch, so the thrown "bad 7" reaches the outer catch. Its error
        ' action records only "caught", and the finally block still raises its alert.
        Dim ctx = Run("<try>
                         <try><throw text=""bad {0}""><int value=""7""/></throw><alert text=""not reached""/></try>
                         <catch><error text=""caught""/></catch>
                         <finally><alert text=""finally""/></finally>
                       </try>")

        Assert.Equal({"caught"}, ctx.Errors)
        Assert.Equal({"finally"}, ctx.Alerts)
        Assert.True(ctx.HasErrors)
    End Sub

    <Fact>
    Public Sub MapHoldsValuesByKeyIgnoringCaseWhenAsked()
        ' With ci="true", "APPLES" finds the 3 stored under "Apples". One map holds both an int
        ' and a string, so the count is 2, and the keys are joined with commas in the spelling
        ' they were stored with.
        Dim ctx = Run("<define-map id=""m"" ci=""true""/>
                       <set><map-int id=""m""><key value=""Apples""/></map-int><int value=""3""/></set>
                       <set><map-string id=""m""><key value=""pears""/></map-string><string value=""none""/></set>
                       <alert text=""{0} {1} {2}""><map-int id=""m""><key value=""APPLES""/></map-int><map-count id=""m""/><map-keys id=""m""/></alert>")

        Assert.Equal({"3 2 Apples,pears"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub ListsAddSortCountAndJoinTheirItems()
        ' The list holds 03-05 and 01-02, plus 01-02 with 30 days added, which is 02-01. Sorted
        ' ascending, items 0 and 2 (counted from zero) are 01-02 and 03-05. Sorted descending,
        ' item 0 is 03-05.
        Dim ctx = Run("<define-list id=""days"" type=""date"" context=""true""><items><date value=""2024-03-05""/><date value=""2024-01-02""/></items></define-list>
                       <list-add id=""days""><add-days><date value=""2024-01-02""/><int value=""30""/></add-days></list-add>
                       <list-sort id=""days""/>
                       <alert text=""{0}: {1:MM-dd} {2:MM-dd}""><list-count id=""days""/><list-item id=""days""><int value=""0""/></list-item><list-item id=""days""><int value=""2""/></list-item></alert>
                       <list-sort id=""days"" order=""Descending""/>
                       <alert text=""{0:MM-dd}""><list-item id=""days""><int value=""0""/></list-item></alert>")

        Assert.Equal({"3: 01-02 03-05", "03-05"}, ctx.Alerts)
        Assert.Equal(DataType.Date, ctx.GetContextLists()("days"))
    End Sub

    <Fact>
    Public Sub JsonArrayItemsAreRemovedAndListedOneByOne()
        ' Removing a[1] drops the value 2, leaving 1,3. b's empty string stays as an empty entry,
        ' which is why the second list starts with a comma.
        Dim ctx = Run("<define-json id=""j"" value='{""a"":[1,2,3],""b"":["""",""x"",""y""]}'/>
                       <json-remove id=""j"" path=""a[1]""/>
                       <alert text=""{0};{1}""><json-list id=""j"" path=""a[*]""/><json-list id=""j"" path=""b[*]""/></alert>")

        Assert.Equal({"1,3;,x,y"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub IntegersCompareWithDecimalsAndLongsByValue()
        ' 3000000000 is beyond the Int32 range, yet both pairs compare by value and both
        ' conditions hold. The &lt; escapes become "<" in the alert text.
        Dim ctx = Run("<if><condition><lt><int value=""2""/><decimal value=""2.5""/></lt></condition><then><alert text=""2 &lt; 2.5""/></then></if>
                       <if><condition><lt><int value=""1""/><long value=""3000000000""/></lt></condition><then><alert text=""1 &lt; 3000000000""/></then></if>")

        Assert.Equal({"2 < 2.5", "1 < 3000000000"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub SubstrWithTheLargestCountTakesTheRest()
        ' The start index 3 counts from zero, so "hello" gives "lo". A count of Int32.MaxValue
        ' runs past the end and only takes the rest of the string.
        Dim ctx = Run("<alert text=""{0}""><substr><string value=""hello""/><int value=""3""/><int value=""2147483647""/></substr></alert>")

        Assert.Equal({"lo"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub IncludedScriptsRunInPlace()
        ' IncludeRules is called for each include node and returns a source built from the node's
        ' name, here a single alert naming it.
        Dim engine As New RuleEngine(New CompilerOptions With {
            .IsIncludeEnabled = True,
            .IncludeRules = Function(node) New RuleSource(Nothing, node.GetName(), "<rules><alert text=""from " & node.GetName() & """/></rules>")})
        Dim ctx As New Context()

        engine.Compile(New RuleSource(Nothing, "main", "<rules><alert text=""first""/><include name=""common""/><alert text=""last""/></rules>")).Execute(ctx)

        ' The included alert lands between "first" and "last", where the include stands.
        Assert.Equal({"first", "from common", "last"}, ctx.Alerts)
    End Sub

    <Fact>
    Public Sub AliasesExpandInAttributes()
        ' The alias is replaced inside the later attribute's text, which relies on the shared
        ' engine's IsAliasEnabled.
        Dim ctx = Run("<alias name=""Greeting"" value=""hello""/><alert text=""$(Greeting) world""/>")

        Assert.Equal({"hello world"}, ctx.Alerts)
    End Sub

End Class
