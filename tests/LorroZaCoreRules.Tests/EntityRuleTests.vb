Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports LorroZa.Core.Rules.Internals

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Product rules compiled by EntityRuleEngine, which registers the engine's library and this part's,
''' and run on an EntityContext, as the rule services run them. The rules here need no database:
''' the context's session is opened, never connected.
''' </summary>
Public Class EntityRuleTests

    Public Sub New()
        Installed.InitFactory()
    End Sub

    Private Shared Function Run(script As String, args As EntityContextArgs) As EntityContext
        Dim rules = EntityRuleEngine.Instance.Compile(New RuleSource(Nothing, "test", "<rules>" & script & "</rules>"))
        Dim ctx As New EntityContext(args)
        rules.Execute(ctx)
        Return ctx
    End Function

    <Fact>
    Public Sub ValidationErrorsAreCollectedForTheCallerAndSeenByTheCondition()
        Using New CoreSession()
            Dim ctx = Run("<validation-error type=""name"" text=""Name '{0}' is taken.""><string value=""Acme""/></validation-error>
                           <if><condition><has-validation-errors/></condition><then><alert text=""invalid""/></then></if>",
                          New EntityContextArgs())

            Dim item = Assert.Single(ctx.ValidationErrors.Value)
            Assert.Equal(Validation.FieldType.Name, item.Type)
            Assert.Equal("Name 'Acme' is taken.", item.Message)
            Assert.True(ctx.HasValidationErrors)
            Assert.Equal({"invalid"}, ctx.Alerts)
        End Using
    End Sub

    <Fact>
    Public Sub ReportJsonFailsOnAPathThatIsNotThere()
        Using New CoreSession()
            Dim ex = Assert.Throws(Of RuleException)(
                Sub() Run("<define-json id=""doc"" value=""{'a': {'b': 1}}""/>
                           <report-set-json id=""doc"" path=""a.c""/>",
                          New EntityContextArgs With {.IsReport = True}))

            Assert.Contains("JSON path 'a.c' was not found.", ex.Message)
        End Using
    End Sub

End Class
