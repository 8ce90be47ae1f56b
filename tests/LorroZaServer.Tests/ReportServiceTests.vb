Imports System.IO
Imports System.Text
Imports System.Threading
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Reports

''' <summary>
''' Report templates through the client of LorroZaServices, on the installed database: added, saved, listed and rendered, a rule
''' script's report rendered, and kept from deletion while a canvas opens them.
''' </summary>
Public Class ReportServiceTests

    ''' <summary>
    ''' Runs before every test. Rendering and canvas persistence depend on the registered elements
    ''' and on system settings initialised inside a data session.
    ''' </summary>
    Public Sub New()
        Server.Init()
        ' The canvas elements and the keys that a canvas's hash is made with, as the server's start loads them
        ' (ServerManager).
        Element.RegisterKnownTypes()
        Using New DataSession
            LorroZa.Core.Settings.SystemSetting.Init()
        End Using
    End Sub

    ''' <summary>
    ''' Adds the first 8 hex digits of a new GUID to the prefix, so "Summary" becomes something like
    ''' "Summary3f9a01bc". This keeps names apart across runs on the same database.
    ''' </summary>
    Private Shared Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Wraps the layout text in CDATA inside a report element and encodes it as UTF-8. The tests
    ''' build both the uploaded and the expected bytes with it, so Assert.Equal compares the arrays
    ''' byte for byte.
    ''' </summary>
    Private Shared Function Template(text As String) As Byte()
        Return Encoding.UTF8.GetBytes("<report><layout><![CDATA[" & text & "]]></layout></report>")
    End Function

    ''' <summary>
    ''' The template path in TemplateName is only a name; the content travels in TemplateContent.
    ''' The error is checked before Data.Value is read, so a failed add stops the test here.
    ''' </summary>
    Private Shared Function AddHtmlReport(name As String) As Integer
        Dim added = New ReportServiceClient().AddReport(New ReportDTO With {
            .Name = name, .IsEnabled = True, .ReportType = ReportType.Template,
            .TemplateName = "C:\templates\summary.xml", .TemplateContent = Template("<h1>[[report/name]]</h1>")})
        Assert.False(added.HasError, added.Error?.Message)
        Return added.Data.Value
    End Function

    ''' <summary>
    ''' Deletion runs as a server task. SpinUntil polls until the task is no longer active and
    ''' returns False after 15000 ms, which fails the assert. The outcome of the task is not checked
    ''' here; callers see it by loading the report afterwards.
    ''' </summary>
    Private Shared Sub Delete(id As Integer)
        Dim req As New DeleteRequest
        req.ReportIDs.Add(id)
        Dim task = New ReportServiceClient().DeleteReports(req).Data.TaskID
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(task), 15000))
    End Sub

    <Fact>
    Public Sub AnHtmlReportIsAddedSavedListedAndRendered()
        Using CurrentUser.AsUser("admin")
            Dim name = Unique("Summary")
            Dim id = AddHtmlReport(name)

            ' The save swaps in a new template under "summary.XML". The reload below shows the
            ' upper-case extension is kept exactly as sent.
            Dim saved = New ReportServiceClient().SaveReport(New ReportDTO With {
                .Id = id, .Name = name, .Description = "Saved", .IsEnabled = True,
                .TemplateName = "summary.XML", .TemplateContent = Template("<p>[[report/desc]]: [[report/name]]</p>")})
            Assert.False(saved.HasError, saved.Error?.Message)

            Dim loaded = New ReportServiceClient().LoadReport(id, True).Data
            Assert.Equal("summary.XML", loaded.TemplateName)
            Assert.Equal(Template("<p>[[report/desc]]: [[report/name]]</p>"), loaded.TemplateContent)
            Assert.Contains(New ReportServiceClient().ListHtmlReports().Data, Function(r) r.Id = id AndAlso r.Description = "Saved")

            ' OnlyHTML asks for the rendered HTML file. The file name is the report name plus
            ' ".html", and the placeholders are filled in, giving "<p>Saved: Summary3f9a01bc</p>".
            Dim export = New ReportServiceClient().ExportReport(New ExportReportRequest With {.ReportID = id, .OnlyHTML = True})
            Assert.False(export.HasError, export.Error?.Message)
            Assert.Equal(name & ".html", export.Data.FileName)
            Assert.Equal("<p>Saved: " & name & "</p>", File.ReadAllText(export.Data.FilePath))

            ' Another kind of file may not take the template's place.
            Dim refused = New ReportServiceClient().SaveReport(New ReportDTO With {
                .Id = id, .Name = name, .TemplateName = "summary.docx", .TemplateContent = {1}})
            ' A .docx name with one byte of content is refused with error code 1.
            Assert.Equal(1, refused.Error.Code)
        End Using
    End Sub

    <Fact>
    Public Sub ARuleScriptsReportIsAnHtmlReportAndRendersWhatTheScriptAppends()
        Using CurrentUser.AsUser("admin")
            Dim name = Unique("Tally")
            ' The script is added through the service, then its content is set directly in the
            ' core inside a data session.
            Dim script = New LorroZa.Services.Rules.RuleServiceClient().AddScript(New LorroZa.Services.Rules.RuleScriptDTO With {.Name = name}).Data.Value
            Using New DataSession
                ' The value is XML-escaped inside the attribute, so once parsed it is
                ' "<p>Tally</p>", which the export below must hold exactly.
                LorroZa.Core.Rules.RuleScript.Load(script).SetStringContent("<rules><report-append><string value=""&lt;p&gt;Tally&lt;/p&gt;""/></report-append></rules>")
            End Using
            ' The report has no template content; ReportType.RuleScript and ScriptID make the
            ' script's output the report body.
            Dim added = New ReportServiceClient().AddReport(New ReportDTO With {.Name = name, .IsEnabled = True, .ReportType = ReportType.RuleScript, .ScriptID = script})
            Assert.False(added.HasError, added.Error?.Message)
            Assert.Contains(New ReportServiceClient().ListHtmlReports().Data, Function(r) r.Id = added.Data.Value)

            Dim export = New ReportServiceClient().ExportReport(New ExportReportRequest With {.ReportID = added.Data.Value, .OnlyHTML = True})
            Assert.False(export.HasError, export.Error?.Message)
            Assert.Equal("<p>Tally</p>", File.ReadAllText(export.Data.FilePath))
        End Using
    End Sub

    <Fact>
    Public Sub AReportThatACanvasButtonOpensIsNotDeleted()
        Using CurrentUser.AsUser("admin")
            Dim id = AddHtmlReport(Unique("Opened"))
            Dim button As New LorroZa.Core.Canvas.Common.ButtonElement() With {.Label = "Open"}
            button.OnClick.ID = "report"
            ' The parameter names the report by its ID as a string. This is what GetReferences
            ' then finds in the persisted canvas.
            button.OnClick.Parameters.Add(New ActionParameter With {.Name = "report", .Type = LorroZa.Services.Canvas.ParameterType.Report, .Value = id.ToString()})
            Dim doc As New CanvasDocument(LorroZa.Services.Canvas.CanvasType.Form)
            Using New DataSession
                Dim content As New DocumentContent
                content.Elements.Add(button)
                doc.SetContent(content)
                doc.Persist()
            End Using

            ' FromCanvas must hold exactly one reference, which points at this document and at the
            ' button's element ID.
            Dim refs = New ReportServiceClient().GetReferences(id).Data.FromCanvas
            Assert.Equal(doc.Id, refs.Single().DocumentID)
            Assert.Equal(button.ID, refs.Single().ElementID.Value)

            ' The first delete finishes, but the report still loads, because the canvas button
            ' still opens it.
            Delete(id)
            Assert.False(New ReportServiceClient().LoadReport(id, False).HasError)

            Using New DataSession
                ' Once the canvas is gone, nothing references the report. The second delete
                ' removes it, and loading then answers error code 4.
                CanvasDocument.Load(doc.Id).Delete()
            End Using
            Delete(id)
            Assert.Equal(4, New ReportServiceClient().LoadReport(id, False).Error?.Code)
        End Using
    End Sub

End Class
