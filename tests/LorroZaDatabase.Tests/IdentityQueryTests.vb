Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries

''' <summary>
''' The users and groups that the identity picker offers, through the query template Identity.xml as the identity
''' service runs it: found by the name they show, disabled users left out.
''' </summary>
Public Class IdentityQueryTests

    Public Sub New()
        Installed.Init()
        ' The query configuration is set up before the Identity.xml template is loaded.
        QueryConfiguration.Init()
    End Sub

    <Fact>
    Public Sub ActiveIdentitiesAreFoundByTheNameTheyShow()
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' Seeds three identities that all contain "Doe": an active user, a disabled user
                ' and a group, whose type is 1 and which has no first or last name.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Identity] ([IdentityType], [Name], [FirstName], [LastName], [IsDisabled]) VALUES " &
                    "(0, 'jdoe', 'Jane', 'Doe', 0), (0, 'rdoe', 'Richard', 'Doe', 1), (1, 'Doe Family', NULL, NULL, 0)").ExecuteUpdate()
            End Using

            Using New DataSession
                Dim palette = QueryPalette.Load("Identity.xml")
                Dim qry As New Query(palette, True)
                qry.Columns.Add(palette.Column("ObjectId"))
                qry.Columns.Add(palette.Column("AccountID"))
                qry.Columns.Add(palette.Column("ObjectName"))
                ' Contains "Doe" matches all three identities; the ActiveOnly context filter then
                ' drops the disabled rdoe.
                qry.Filters.Add(palette.Column("ObjectName").CreateFilter(FilterOperator.Contains, "Doe"))
                qry.AddContextFilter("ActiveOnly")
                qry.OrderBy.Add(OrderDirection.Ascending, palette.Column("ObjectName"))

                Dim result = qry.Execute(0, 10)

                ' For a user, the name shown joins the first and last names, as in "Jane Doe"; for
                ' the group, it is its name. Ascending order puts "Doe Family" before "Jane Doe".
                Assert.Equal({"Doe Family|Doe Family", "jdoe|Jane Doe"}, result.Rows.Select(Function(r) CStr(r(1)) & "|" & CStr(r(2))))
                Assert.IsType(Of Integer)(result.Rows.First()(0))
                ' The row count is taken after the filters, so it is 2, not 3.
                Assert.Equal(2L, qry.GetRowCount())
            End Using
        End Using
    End Sub

End Class
