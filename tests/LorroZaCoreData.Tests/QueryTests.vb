Imports System.IO
Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries

''' <summary>
''' The query engine as the views run it: a palette loaded from a query template (the tests' own, read from
''' Application.ConfigPath, as the appSetting Query.Template.External asks), a query of its columns with a filter and an
''' order, run on the installed database.
''' </summary>
Public Class QueryTests

    Public Sub New()
        Installed.Init()
        ' The appSetting as a site's Web.config gives it (a test process has none to read).
        System.Configuration.ConfigurationManager.AppSettings.Set("Query.Template.External", "true")
        LorroZa.Core.Application.ConfigPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates")
        QueryConfiguration.Init()
    End Sub

    <Fact>
    Public Sub AQueryReturnsItsColumnsFilteredAndOrderedWithTheJoinsItsColumnsName()
        Using CurrentUser.AsSystem()
            Using New DataSession
                Dim palette = QueryPalette.Load("Identities.xml")
                Dim q As New Query(palette)
                q.Columns.Add(palette("Name"))
                q.Columns.Add(palette("Member"))
                ' The user admin matches the filter too, and the template's own where leaves it out.
                q.Filters.Add(palette("Name").CreateFilter(FilterOperator.Contains, "dmin"))
                q.OrderBy.Add(OrderDirection.Descending, palette("Name"))

                Dim result = q.Execute(0, 0)

                Assert.Equal({"System Administrators|admin", "Administrators|admin"},
                             result.Rows.Select(Function(r) String.Join("|", r)))
                Assert.Equal(2L, q.GetRowCount())
            End Using
        End Using
    End Sub

End Class
