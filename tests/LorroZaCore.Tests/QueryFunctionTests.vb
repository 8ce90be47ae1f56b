Imports LorroZa.Core.Queries

''' <summary>
''' The functions that a query applies to its columns, as the query configuration declares them.
''' </summary>
Public Class QueryFunctionTests

    Shared Sub New()
        ' The shared constructor declares the functions once for the class: count aggregates three
        ' target types, year is a DateTime scalar returning Int32 with a name format, and upper
        ' declares no return type.
        QueryFunction.InitFunctions(
            <functions>
                <function id="count" type="Aggregate" targets="String,Int32,DateTime" returns="Int32" sql="COUNT({0})"/>
                <function id="year" name="Year" type="Scalar" targets="DateTime" returns="Int32" sql="YEAR({0})" format="Year of {0}"/>
                <function id="upper" type="Scalar" targets="String" sql="UPPER({0})"/>
            </functions>)
    End Sub

    <Fact>
    Public Sub FunctionsWrapTheColumnInOrderAndTheLastDeclaredTypeWins()
        Dim year = QueryFunction.GetFunction("year", QueryFunctionType.Scalar, GetType(Date))
        Dim count = QueryFunction.GetFunction("count", QueryFunctionType.Aggregate, GetType(String))

        ' Functions apply in list order, each placing the SQL so far into its {0}: year gives
        ' YEAR([c].[Created]), which count then wraps.
        Assert.Equal("COUNT(YEAR([c].[Created]))", QueryFunction.ToSQL("[c].[Created]", {year, count}))
        ' The return type is the last one declared along the list, here count's Int32; upper alone
        ' declares none, so the result is Nothing.
        Assert.Equal(GetType(Integer), QueryFunction.ToReturnType({year, count}))
        Assert.Null(QueryFunction.ToReturnType({QueryFunction.GetFunction("upper", QueryFunctionType.Scalar, GetType(String))}))
        ' A null entry is left out rather than failing.
        Assert.Single(QueryFunction.ToList(year, Nothing))
    End Sub

    <Fact>
    Public Sub LookupChecksTheTypeAndTheTargetAndFailsOnlyWhenAsked()
        ' Lookup yields Nothing when the kind or the target type does not match, since year is
        ' only a DateTime scalar.
        Assert.Null(QueryFunction.GetFunction("year", QueryFunctionType.Scalar, GetType(String)))
        Assert.Null(QueryFunction.GetFunction("year", QueryFunctionType.Aggregate, GetType(Date)))
        ' Passing True turns both a mismatch and an unknown id into KeyNotFoundException.
        Assert.Throws(Of KeyNotFoundException)(Function() QueryFunction.GetFunction("year", QueryFunctionType.Scalar, GetType(String), True))
        Assert.Throws(Of KeyNotFoundException)(Function() QueryFunction.GetFunction("nope", QueryFunctionType.Scalar, GetType(String), True))

        Assert.Equal({"count"}, QueryFunction.GetFunctions(QueryFunctionType.Aggregate, GetType(Date)).Select(Function(f) f.Id))
        Assert.Equal({"year"}, QueryFunction.GetFunctions(QueryFunctionType.Scalar, GetType(Date)).Select(Function(f) f.Id))
    End Sub

    <Fact>
    Public Sub NamesFollowTheFormatElseNameOfColumn()
        ' year's format puts the column in {0}; upper has neither a format nor a name, so its id
        ' is joined to the column by "of".
        Assert.Equal("Year of Created", QueryFunction.GetFunction("year", QueryFunctionType.Scalar, GetType(Date)).FormatName("Created"))
        Assert.Equal("upper of Name", QueryFunction.GetFunction("upper", QueryFunctionType.Scalar, GetType(String)).FormatName("Name"))
    End Sub

End Class
