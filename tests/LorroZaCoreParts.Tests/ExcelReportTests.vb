Imports System.IO
Imports LorroZa.Core.Reports
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Sydatra.Data

''' <summary>
''' An Excel report: the template's "_data" rows say which value goes to which cell; the report
''' writes them and drops its control sheets.
''' </summary>
Public Class ExcelReportTests

    Public Sub New()
        ' The session factory is built once, because the tests open a CoreSession around report
        ' creation.
        Factory.Init()
    End Sub

    ''' <summary>A template with a "Summary" sheet and the given "_data" rows (list, sheet, cell, tag, value).</summary>
    Private Shared Function TemplateBook(ParamArray rows As String()()) As Byte()
        Dim book As New XSSFWorkbook()
        Dim summary = book.CreateSheet("Summary")
        summary.CreateRow(0).CreateCell(0).SetCellValue("Report")
        summary.CreateRow(4).CreateCell(0).SetCellValue("Total")
        ' A workbook name, Total, points at B5, the cell beside the "Total" label, so a _data row
        ' can target it as #Total.
        Dim total = book.CreateName()
        total.NameName = "Total"
        total.RefersToFormula = "Summary!$B$5"

        Dim data = book.CreateSheet("_data")
        Dim header = data.CreateRow(0)
        ' The header gives the five control columns in order, each cell appended at the row's
        ' current cell count.
        For Each title In {"list", "worksheet", "cell", "url", "value"}
            header.CreateCell(header.Cells.Count).SetCellValue(title)
        Next
        For i = 0 To rows.Length - 1
            Dim row = data.CreateRow(i + 1)
            For j = 0 To rows(i).Length - 1
                ' A Nothing entry creates no cell, so that column is absent from the row rather
                ' than empty.
                If rows(i)(j) IsNot Nothing Then row.CreateCell(j).SetCellValue(rows(i)(j))
            Next
        Next

        Using stream As New MemoryStream()
            ' Passing True leaves the stream open, so ToArray can still read it after the write.
            book.Write(stream, True)
            Return stream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub TheDataRowsAreWrittenToTheirCellsAndTheControlSheetIsDropped()
        ' Rows with a url take their value from that tag, the #Total row gives a literal value to
        ' the named cell, and the last row belongs to the orders list.
        Dim content = TemplateBook(
            {Nothing, "Summary", "B1", "report/name", Nothing},
            {Nothing, "Summary", "#Total", Nothing, "all rows"},
            {Nothing, "Summary", "C1", "report/template", Nothing},
            {"orders", "Summary", "D1", "report/name", Nothing})
        Dim template As New ReportTemplate("Quarterly sales") With {.TemplateName = "sales.xlsx"}
        template.SetContent(content)

        Dim book As XSSFWorkbook
        Using New CoreSession()
            Dim report = ReportBase.CreateReport(template)
            ' The file name is the template's title plus the extension of its TemplateName.
            Assert.Equal("Quarterly sales.xlsx", report.GetReportFileName())
            book = New XSSFWorkbook(report.Export())
        End Using

        ' Only Summary remains, because the _data control sheet has been removed on export.
        Assert.Equal(1, book.NumberOfSheets)
        Dim sheet = book.GetSheet("Summary")
        Assert.Equal("Quarterly sales", sheet.GetRow(0).GetCell(1).StringCellValue)
        Assert.Equal("sales.xlsx", sheet.GetRow(0).GetCell(2).StringCellValue)
        Assert.Equal("all rows", sheet.GetRow(4).GetCell(1).StringCellValue)
        ' A row of a list is written only while that list's results are.
        Assert.Null(sheet.GetRow(0).GetCell(3))
    End Sub

    <Fact>
    Public Sub OnlyTemplatesOfKnownKindsMakeReports()
        ' The extension check ignores case: XLSM is accepted and pdf is not, so CreateReport
        ' throws NotSupportedException for pdf.
        Assert.True(ReportBase.HasValidExtension("Sales.XLSM"))
        Assert.False(ReportBase.HasValidExtension("sales.pdf"))

        Dim template As New ReportTemplate("Sales") With {.TemplateName = "sales.pdf"}
        Assert.Throws(Of NotSupportedException)(Function() ReportBase.CreateReport(template))
    End Sub

    <Fact>
    Public Sub AnXmlReportWhoseTemplateHoldsNoContentIsEmpty()
        Dim template As New ReportTemplate("Notes") With {.TemplateName = "notes.xml"}

        Using New CoreSession()
            ' An xml template that was given no content exports a zero-length result.
            Assert.Equal(0L, ReportBase.CreateReport(template).Export().Length)
        End Using
    End Sub

    <Fact>
    Public Sub AMacroEnabledTemplateIsSavedToAFileAsMacroEnabled()
        Dim macroBook As New XSSFWorkbook(New MemoryStream(TemplateBook({Nothing, "Summary", "B1", "report/name", Nothing})))
        ' The template is rewritten as a macro-enabled workbook, so the export has to keep that
        ' kind when it writes to a file.
        macroBook.WorkbookType = XSSFWorkbookType.XLSM
        Dim template As New ReportTemplate("Macros") With {.TemplateName = "macros.xlsm"}
        Using stream As New MemoryStream()
            macroBook.Write(stream, True)
            template.SetContent(stream.ToArray())
        End Using

        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsm")
        Try
            Using New CoreSession()
                ' Export to a path writes the file, and the Finally block deletes it whether or
                ' not the assertion passes.
                ReportBase.CreateReport(template).Export(file)
            End Using
            Assert.True(New XSSFWorkbook(file).IsMacroEnabled())
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
