Imports Sydatra.Core.Security
Imports LorroZa.Core

''' <summary>
''' What the server's start (ServerManager.Init and InitDAL) runs on a freshly installed database.
''' </summary>
Public Class ServerStartTests

    ''' <summary>
    ''' Every test instance calls this, but the database is installed only once.
    ''' </summary>
    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub TheStartsInitsRunOnAFreshInstall()
        Using CurrentUser.AsSystem()
            ' These two inits run outside any DataSession. The inits that need the database run
            ' inside the session below.
            Canvas.Element.RegisterKnownTypes()
            Queries.QueryConfiguration.Init()

            Using New DataSession
                Assert.Equal(New Version(6, 2, 0, 76), Database.GetVersion())
                Database.InitAudit()
                Settings.SystemSetting.Init()
                Files.DocumentType.InitDefault()
                Canvas.CanvasSession.Purge()
            End Using

            Using New DataSession
                ' The keys that Crypto.Init made are stored, and the default document type with its canvas.
                Assert.False(String.IsNullOrEmpty(Settings.SystemSetting.GetStringValue("5B4EF448-5602-45B1-9873-FF4CECB50167")))
                Dim docType = Files.DocumentType.LoadDefault()
                Assert.True(docType.IsDefault)
                Assert.NotNull(docType.Canvas)
                ' Assert.Same requires InitDefault to return the very instance LoadDefault gave. A
                ' second call reuses the existing default and makes no new one.
                Assert.Same(docType, Files.DocumentType.InitDefault())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentTypeIsSavedWithItsCanvasAndDeleted()
        Using CurrentUser.AsSystem()
            Dim id As Integer
            Using New DataSession
                ' The installation's keys, which the start loads before any canvas is made.
                Settings.SystemSetting.Init()
                Dim docType As New Files.DocumentType("Invoices", "Scanned invoices")
                docType.Persist()
                id = docType.Id
                ' Persisting the document type also gives it a canvas with its own Id, which can
                ' then be loaded on its own.
                Dim canvasID = docType.Canvas.Id
                Assert.Equal(canvasID, Canvas.CanvasDocument.Load(canvasID).Id)
            End Using

            Using New DataSession
                Dim docType = Files.DocumentType.Load(id)
                Assert.Equal("Invoices", docType.Name)
                Assert.False(docType.IsDefault)
                ' The canvas made for a document type is of type DocType.
                Assert.Equal(LorroZa.Services.Canvas.CanvasType.DocType, docType.Canvas.Type)
                docType.Delete()
            End Using

            Using New DataSession
                ' After the delete, Load returns Nothing rather than throwing.
                Assert.Null(Files.DocumentType.Load(id))
            End Using
        End Using
    End Sub

End Class
