Imports System.Xml

''' <summary>
''' The errors a bad script raises, while it is compiled and while it runs: a RuleException that
''' names the script and the line, as the script editor and the job history show them.
''' </summary>
Public Class ScriptErrorTests

    Private Shared Function CompileError(script As String) As RuleException
        ' Expects compiling the script as given to throw, and returns the exception so its message
        ' and tags can be checked.
        Return Assert.Throws(Of RuleException)(Function() RuleScriptTests.Compile(script))
    End Function

    Private Shared Function RunError(script As String) As RuleException
        ' Run adds the rules root and executes, so the RuleException may come from compiling or
        ' from running.
        Return Assert.Throws(Of RuleException)(Function() RuleScriptTests.Run(script))
    End Function

    <Fact>
    Public Sub MalformedXmlIsReportedWithTheParsersLine()
        Dim ex = CompileError("<rules>" & vbLf & "<alert text=""a"">" & vbLf & "</rules>")

        Assert.IsType(Of XmlException)(ex.InnerException)
        Assert.Equal(ex.InnerException.Message, ex.Message)
        Assert.Equal("test", ex.Tags(RuleException.SCRIPT_NAME))
        Assert.Equal(3, ex.Tags(RuleException.SCRIPT_LINE))
    End Sub

    <Fact>
    Public Sub ScriptMustHaveTheRulesRootAndKnownKeywords()
        ' A root other than rules is refused, and the message names 'rules'.
        Dim root = CompileError("<script/>")
        Assert.Contains("'rules'", root.Message)

        ' The unknown keyword stands on the third line, and that line is the one reported.
        Dim unknown = CompileError("<rules>" & vbLf & "<alert text=""a""/>" & vbLf & "<frobnicate/></rules>")
        Assert.Equal("Keyword 'frobnicate' is not recognized.", unknown.Message)
        Assert.Equal(3, unknown.Tags(RuleException.SCRIPT_LINE))
    End Sub

    <Fact>
    Public Sub ActionsCheckTheirSubTermsAndSubActions()
        ' break takes no sub-terms, set needs at least a target and a value, and else is refused
        ' when it comes straight after condition with no then.
        Assert.Equal("'break' does not allow sub-terms.", CompileError("<rules><break><int value=""1""/></break></rules>").Message)
        Assert.Equal("Action 'set' requires at least 2 sub-term(s).", CompileError("<rules><set><int value=""1""/></set></rules>").Message)
        Assert.Equal("Keyword 'else' is not expected here.", CompileError("<rules><if><condition><true/></condition><else/></if></rules>").Message)
    End Sub

    <Fact>
    Public Sub UndefinedNamesFailWhenTheScriptRuns()
        Dim ex = RunError("<set>" & vbLf & "<var id=""missing""/><int value=""1""/></set>")

        Assert.Equal("Variable 'missing' is not defined.", ex.Message)
        Assert.Equal(2, ex.Tags(RuleException.SCRIPT_LINE))
        Assert.Equal("Procedure 'nothing' is not defined.", RunError("<proc id=""nothing""/>").Message)
        ' A second define-var of the same name fails when the script runs.
        Assert.Equal("Variable 'x' is already defined.", RunError("<define-var id=""x"" type=""int""/><define-var id=""x"" type=""int""/>").Message)
    End Sub

    <Fact>
    Public Sub RunErrorsNameTheScriptsId()
        Dim id = Guid.NewGuid()
        ' The engine is used directly because the Compile helper passes no id. The id comes back
        ' in SCRIPT_ID as its string.
        Dim rules = RuleScriptTests.Engine.Compile(New RuleSource(id, "test", "<rules><proc id=""nothing""/></rules>"))

        Dim ex = Assert.Throws(Of RuleException)(Sub() rules.Execute(New Context()))

        Assert.Equal(id.ToString(), ex.Tags(RuleException.SCRIPT_ID))
    End Sub

    <Fact>
    Public Sub FailuresInsideAnActionCarryTheActionAndItsLine()
        ' The inner exception is the JSON parser's own failure and not a RuleException. The
        ' message is prefixed with the action's keyword, and the line is 2.
        Dim ex = RunError("<alert text=""a""/>" & vbLf & "<define-json id=""j"" value=""{oops""/>")

        Assert.IsNotType(Of RuleException)(ex.InnerException)
        Assert.StartsWith("define-json: ", ex.Message)
        Assert.Equal(2, ex.Tags(RuleException.SCRIPT_LINE))
    End Sub

    <Fact>
    Public Sub TermsRefuseValuesTheyCannotConvert()
        ' The string "abc" cannot become a decimal for add, and a boolean cannot become a date for
        ' year. Each message quotes the value that failed.
        Assert.Equal("'abc' cannot be converted to a decimal.", RunError("<alert><add><string value=""abc""/><int value=""1""/></add></alert>").Message)
        Assert.Equal("'true': a boolean cannot be converted to a date.", RunError("<alert><year><true/></year></alert>").Message)
    End Sub

    <Fact>
    Public Sub ScriptsThatIncludeEachOtherAreRefused()
        Dim sources As New Dictionary(Of String, String) From {
            {"a", "<rules><include name=""b""/></rules>"},
            {"b", "<rules><alert text=""b""/>" & vbLf & "<include name=""a""/></rules>"}}
        ' a includes b and b includes a, so the compiler meets a cycle while reading b.
        Dim engine As New RuleEngine(New CompilerOptions With {
            .IsIncludeEnabled = True,
            .IncludeRules = Function(node) New RuleSource(Nothing, node.GetName(), sources(node.GetName()))})

        Dim ex = Assert.Throws(Of RuleException)(Function() engine.Compile(New RuleSource(Nothing, "a", sources("a"))))

        Assert.Equal("Rules cannot include themselves.", ex.Tags("TargetError"))
        Assert.Equal("b", ex.Tags("TargetName"))
        Assert.Equal(2, ex.Tags("TargetLine"))
    End Sub

End Class
