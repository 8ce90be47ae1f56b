Imports System.IO
Imports LorroZa.Web.Manage.Controllers

''' <summary>
''' The configuration exported to a file and downloaded through the Manage area's settings controller, on the server's
''' configuration service and the installed database.
''' </summary>
Public Class ConfigExportTests

    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub TheExportedFileIsSentButAFileOutsideTheSharedFolderIsNot()
        Dim exported = Server.Finish(Host.Invoke(New SettingsController(), "ExportConfig", "admin", verb:="POST"))
        Assert.False(exported.Status("Failed").ToObject(Of Boolean)(), exported.Polled)
        Dim exportPath = exported.Status("Tags")("path").ToString()
        Host.Invoke(New SettingsController(), "DownloadConfigFile", "admin", New With {.path = exportPath, .name = "Config"})
        Assert.Equal(File.ReadAllBytes(exportPath), Host.Body)

        Dim outside = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdc")
        File.WriteAllText(outside, "not a configuration")
        Assert.Throws(Of LorroZa.Web.RuleViolation)(Sub() Host.Invoke(New SettingsController(), "DownloadConfigFile", "admin", New With {.path = outside, .name = "Config"}))
    End Sub

End Class
