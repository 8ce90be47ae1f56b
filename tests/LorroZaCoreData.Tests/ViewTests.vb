Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries

''' <summary>
''' Views stored and read back: a view linked to a source view, unlinked from it when the source goes.
''' </summary>
Public Class ViewTests

    Public Sub New()
        ' Installed.Init installs the shared database only on its first call, however many test
        ' classes call it.
        Installed.Init()
    End Sub

    <Fact>
    Public Sub AnUnlinkedViewKeepsTheAnchorOfItsOwnBounds()
        Dim sourceID, linkedID As Integer
        Using CurrentUser.AsSystem()
            Using New DataSession
                Dim template = QueryTemplate.Load("entity")
                sourceID = View.CreateSourceView(template, "Orders").Id
                Dim linked As New View(ViewType.User, template, "My orders")
                ' The linked view gets one anchor node, and the count of 1 is asserted again after
                ' unlinking.
                linked.Bounds.Anchor.Add(New QueryAnchor.Node({7}))
                linked.Persist()
                linkedID = linked.Id
            End Using

            Using New DataSession
                ' The link is written directly in SQL in its own session, so the source view
                ' loaded next has a linked view to unlink.
                CurrentSession.CreateSQLQuery("UPDATE [dbo].[View] SET [SourceID] = :source WHERE [ViewID] = :id") _
                    .SetInt32("source", sourceID).SetInt32("id", linkedID).ExecuteUpdate()
                View.Load(sourceID).UnlinkLinkedViews()
            End Using

            ' A fresh session reloads the view from the database, so the asserts see what was
            ' stored: no Source, and the anchor count still 1.
            Using New DataSession
                Dim linked = View.Load(linkedID)
                Assert.Null(linked.Source)
                Assert.Equal(1, linked.Bounds.Anchor.Count)
            End Using
        End Using
    End Sub

End Class
