Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Services.Security

''' <summary>
''' The recycle bin as a user lists it, through the query template RecycleBin.xml, which extends Entity.xml: the
''' entities sent to the bin that the user may read.
''' </summary>
Public Class RecycleBinQueryTests

    Public Sub New()
        Installed.Init()
        QueryConfiguration.Init()
    End Sub

    <Fact>
    Public Sub TheBinHidesAnEntityTheUserMayNotRead()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim entityID As Integer
        Using CurrentUser.AsSystem()
            Using New DataSession
                Call New User("bin-" & token) With {.LicenseType = UserLicenseType.Full}.Persist()
                ' A type with no ACL: no one holds the read bit on its entities.
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity_Type] ([CustomID], [Name], [Icon], [IsExplorable]) VALUES (:id, :id, 'folder', 1)") _
                    .SetString("id", "vault." & token).ExecuteUpdate()
                Dim ent = LorroZa.Core.EntityType.Load("vault." & token).CreateEntity("Vault " & token)
                ent.Status = LorroZa.Core.EntityStatus.RecycleBin
                entityID = ent.Id
            End Using
        End Using

        Using CurrentUser.AsUser("bin-" & token)
            Using New DataSession
                Dim palette = QueryPalette.Load("RecycleBin.xml")
                Dim qry As New Query(palette, True)
                qry.Columns.Add(palette.Column("ObjectId"))
                qry.Columns.Add(palette.Column("ObjectName"))

                Assert.DoesNotContain(entityID, qry.Execute(0, 0).Rows.Select(Function(r) CInt(r(0))))
            End Using
        End Using
    End Sub

End Class
