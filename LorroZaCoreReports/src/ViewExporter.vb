' Builds an Excel workbook from a query's results for a view and returns it as an XLSX stream.
' Export runs the query first, which picks the exportable columns and sets the column lists and
' the row and column counts. InitExport then derives every row and column index from those counts,
' so it must come second. Column headers, data and column styles are written next. Only formatted
' exports add the title, the styled header row with an autofilter, and the footer. Every step
' writes to the first worksheet of the workbook held by one ExcelExporter, and the shared index
' fields tie the steps together.
Imports Aspose.Cells
Imports System.Drawing
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings

Public NotInheritable Class ViewExporter

    Implements IViewExporter

#Region " Member Variables "

    ''' <summary>
    ''' Positions within result.Columns (not column Ids) of the exported columns. Headers and Widths
    ''' are filled in the same loop, so entry i of each list describes the same exported column.
    ''' </summary>
    Private ReadOnly ColumnIDs As New List(Of Integer)
    Private ReadOnly Headers As New List(Of ViewDesignColumn)
    Private ReadOnly Widths As New List(Of Integer)

    Private ColCount As Integer
    Private RowCount As Integer
    ''' <summary>
    ''' Full query row count. It can exceed RowCount because execution is capped at MaxRows, and the
    ''' footer compares the two.
    ''' </summary>
    Private RowTotal As Long

    ''' <summary>
    ''' Zero-based sheet indexes. For unformatted exports TitleRow, HeaderRow and FirstColumn stay
    ''' 0, so the header sits in the top-left cell.
    ''' </summary>
    Private TitleRow As Integer
    Private HeaderRow As Integer
    Private FooterRow As Integer

    Private FirstRow As Integer
    Private LastRow As Integer
    Private FirstColumn As Integer
    Private LastColumn As Integer

    Private ReadOnly Exporter As New ExcelExporter()
    Private ReadOnly IsFormatted As Boolean

#End Region

#Region " Constants "

    ''' <summary>
    ''' Number format index assigned to Style.Number for DateTime data columns and the export date.
    ''' </summary>
    Private Const DATE_FORMAT As Integer = 14
    ''' <summary>
    ''' Setting key read once by MaxRows.
    ''' </summary>
    Private Const MAX_ROWS As String = "core.query.export.maxrows"

#End Region

#Region " Color Properties "

    Private ReadOnly BackColor As Color = Color.FromArgb(242, 242, 242)
    Private ReadOnly LineColor As Color = Color.FromArgb(208, 208, 208)
    Private ReadOnly InfoColor As Color = Color.FromArgb(128, 128, 128)
    Private ReadOnly WarnColor As Color = Color.FromArgb(192, 0, 0)

#End Region

#Region " Private Properties "

    Private ReadOnly Property Workbook As Workbook
        Get
            Return Exporter.Workbook
        End Get
    End Property

    ''' <summary>
    ''' Adds a sheet when the workbook has none, so index 0 always exists for the callers below.
    ''' </summary>
    Private ReadOnly Property Worksheet As Worksheet
        Get
            If Workbook.Worksheets.Count = 0 Then
                Workbook.Worksheets.Add(SheetType.Worksheet)
            End If

            Return Workbook.Worksheets(0)
        End Get
    End Property

    Private ReadOnly Property Cells As Cells
        Get
            Return Worksheet.Cells
        End Get
    End Property

    Private _allStyleFlag As StyleFlag

    ''' <summary>
    ''' All = True makes ApplyStyle copy every attribute of the style rather than selected ones.
    ''' Created on first use and reused.
    ''' </summary>
    Private ReadOnly Property AllStyleFlag As StyleFlag
        Get
            If _allStyleFlag Is Nothing Then
                _allStyleFlag = New StyleFlag()
                _allStyleFlag.All = True
            End If

            Return _allStyleFlag
        End Get
    End Property

    Private _maxRows As Integer?

    ''' <summary>
    ''' Read from system settings on first access and cached for this instance. It serves as both
    ''' the query page size and the number in the warning text.
    ''' </summary>
    Private ReadOnly Property MaxRows As Integer
        Get
            If _maxRows Is Nothing Then
                _maxRows = SystemSetting.GetIntegerValue(MAX_ROWS)
            End If

            Return _maxRows.Value
        End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only from CreateExporter.
    ''' </summary>
    Private Sub New(ByVal formatted As Boolean)
        IsFormatted = formatted
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function CreateExporter(ByVal formatted As Boolean) As IViewExporter
        Return New ViewExporter(formatted)
    End Function

#End Region

#Region " Public Methods "

    Public Function Export(ByVal state As ViewState, ByVal query As Query, Optional ByVal title As String = Nothing) As System.IO.MemoryStream Implements IViewExporter.Export

        ' Must run before InitExport, which computes LastRow and LastColumn from RowCount and
        ' ColCount.
        Dim result As QueryResult = ExecuteQuery(query, state.Design)

        InitExport()
        AddContent(result)

        ' Unformatted output holds only the header row and the data rows.
        If IsFormatted Then
            AddHeader(state.View, title)
            AddFooter()
        End If

        Worksheet.Name = "Export Results"
        Return Exporter.ToStream(SaveFormat.Xlsx)

    End Function

#End Region

#Region " Query Execution & Setup "

    Private Function ExecuteQuery(ByVal query As Query, ByVal design As ViewDesign) As QueryResult

        ' The total is counted before execution, so an empty result throws before any query page
        ' is fetched.
        RowTotal = query.GetRowCount()

        If RowTotal <= 0L Then
            Throw New ExportException("There are no query results to export!")
        End If

        ' Only the first MaxRows rows are fetched; RowCount below may therefore be smaller than
        ' RowTotal.
        Dim result As QueryResult = query.Execute(pageSize:=MaxRows)
        Dim i As Integer = 0

        For Each column As QueryColumn In result.Columns

            ' Columns that are not exportable or have no design entry are skipped, but i still
            ' advances, so ColumnIDs keeps true positions: for A exportable, B not, C exportable,
            ' ColumnIDs is 0, 2.
            If column.IsExportable Then
                Dim designColumn As ViewDesignColumn = design.Columns(column.Id)

                If designColumn IsNot Nothing Then
                    ColumnIDs.Add(i)
                    Headers.Add(designColumn)
                    Widths.Add(designColumn.Width)
                End If
            End If

            i += 1

        Next

        ColCount = ColumnIDs.Count
        RowCount = result.Rows.Count

        If ColCount <= 0 Then
            Throw New ExportException("There are no 'exportable' columns in the query!")
        End If

        Return result

    End Function

#End Region

#Region " Export Initialization "

    Private Sub InitExport()

        ' Set standard page options
        Dim setup As PageSetup = Worksheet.PageSetup
        setup.FitToPagesTall = 0
        setup.FitToPagesWide = 1
        setup.IsPercentScale = False
        setup.Orientation = PageOrientationType.Landscape
        setup.PaperSize = PaperSizeType.PaperLetter
        setup.HeaderMarginInch = 0.25
        setup.FooterMarginInch = 0.25
        setup.LeftMarginInch = 0.5
        setup.RightMarginInch = 0.5
        setup.TopMarginInch = 0.5
        setup.BottomMarginInch = 0.5

        ' Format content if necessary
        If IsFormatted Then
            SetDefaultStyle()
            TitleRow = 1
            HeaderRow = 3
            FirstColumn = 1
        End If

        ' Set indexes
        FirstRow = HeaderRow + 1
        LastRow = FirstRow + RowCount - 1
        FooterRow = LastRow + 1
        LastColumn = FirstColumn + ColCount - 1

    End Sub

    ''' <summary>
    ''' Applied to every cell of the sheet, giving a solid pattern with no borders before any
    ''' content is styled.
    ''' </summary>
    Private Sub SetDefaultStyle()
        Dim style As Style = CreateStyle()
        style.Pattern = BackgroundType.Solid
        SetBorderStyle(style, CellBorderType.None, Color.Empty)
        Cells.ApplyStyle(style, AllStyleFlag)
    End Sub

#End Region

#Region " Add Content "

    Private Sub AddContent(ByVal result As QueryResult)
        AddColumnHeaders()
        AddColumnData(result)
        FormatColumns(result)
    End Sub

    Private Sub AddColumnHeaders()
        Dim currentCol As Integer = FirstColumn

        For Each column As ViewDesignColumn In Headers
            ' The name carries its source names in parentheses, which the colouring below relies
            ' on.
            Dim headerTitle As String = column.GetFullName("{0} ({1})")
            Dim excelCell As Cell = Cells(HeaderRow, currentCol)
            excelCell.PutValue(headerTitle)

            ' If column has auto-generated name, add font contrast to source column name(s)
            If IsFormatted AndAlso Not column.HasCustomName AndAlso column.QueryColumn.HasSuffix Then
                Dim sourceNames As String = column.QueryColumn.GetSourceNames()

                If sourceNames IsNot Nothing Then
                    ' The last sourceNames.Length + 2 characters are dimmed: for "Amount (Total)",
                    ' length 14, with sourceNames "Total", sourceLength is 7 and baseLength is 7,
                    ' covering "(Total)".
                    Dim sourceLength As Integer = sourceNames.Length + 2 ' (), two chars
                    Dim baseLength As Integer = headerTitle.Length - sourceLength
                    excelCell.Characters(baseLength, sourceLength).Font.Color = Color.DimGray
                End If
            End If

            currentCol += 1
        Next
    End Sub

    Private Sub AddColumnData(ByVal result As QueryResult)
        Dim currentRow As Integer = FirstRow

        ' Each record is indexed by the positions in ColumnIDs, so its values line up with Headers
        ' column by column.
        For Each record As Object() In result.Rows

            Dim currentCol As Integer = FirstColumn

            For Each colID As Integer In ColumnIDs
                Cells(currentRow, currentCol).PutValue(record(colID))
                currentCol += 1
            Next

            currentRow += 1
        Next
    End Sub

    Private Sub FormatColumns(ByVal result As QueryResult)
        Dim style As Style = CreateStyle()

        If IsFormatted Then
            style.IsTextWrapped = True
            style.Pattern = BackgroundType.Solid
            style.VerticalAlignment = TextAlignmentType.Top
            SetBorderStyle(style, CellBorderType.Thin, LineColor)
        End If

        ' The date style copies the base style, so it keeps the same borders and wrapping and
        ' differs only in number format.
        Dim dateStyle As Style = CopyStyle(style)
        dateStyle.Number = DATE_FORMAT

        Dim currentCol As Integer = FirstColumn

        For i As Integer = 0 To ColCount - 1
            Dim colID As Integer = ColumnIDs(i)
            Dim column As QueryColumn = result.Columns(colID)
            ' A one-column range covering only the data rows, from FirstRow for RowCount rows.
            Dim range As Range = Cells.CreateRange(FirstRow, currentCol, RowCount, 1)

            If column.ColumnType.Equals(GetType(DateTime)) Then
                range.ApplyStyle(dateStyle, AllStyleFlag)
            Else
                range.ApplyStyle(style, AllStyleFlag)
            End If

            ' Widths(i) pairs with ColumnIDs(i) because both lists were filled together.
            Cells.SetColumnWidthPixel(currentCol, Widths(i))
            currentCol += 1
        Next

        ' Narrow 32-pixel columns frame the table: column 0 on the left and the column just after
        ' LastColumn on the right.
        If IsFormatted Then
            Cells.SetColumnWidthPixel(0, 32)
            Cells.SetColumnWidthPixel(currentCol, 32)
        End If

    End Sub

#End Region

#Region " Add Header "

    Private Sub AddHeader(ByVal view As View, ByVal title As String)
        AddTitle(view, title)
        FormatHeader()
    End Sub

    Private Sub AddTitle(ByVal view As View, ByVal title As String)
        ' Fallback title: the view name, replaced by "<entity> Management" for entity views or by
        ' the explorer folder name for reports, when those lookups return a value.
        If String.IsNullOrWhiteSpace(title) Then
            title = view.Name

            Select Case view.Type
                Case ViewType.Entity
                    Dim name As String = view.GetEntityTypeName()

                    If name IsNot Nothing Then
                        title = name & " Management"
                    End If

                Case ViewType.Report
                    Dim folder As String = view.GetExplorerFolderName()

                    If folder IsNot Nothing Then
                        title = folder
                    End If

            End Select
        End If

        Dim cell As Cell = Cells(TitleRow, FirstColumn)
        ' Copying the cell's current style keeps the sheet-wide defaults and changes only the font
        ' size.
        Dim style As Style = CopyStyle(cell)
        style.Font.Size = 20
        cell.PutValue(title)
        cell.SetStyle(style)
        ' Twice the standard row height, with the title merged across the table's width.
        SetRowHeight(TitleRow, 2)
        MergeRow(TitleRow)
    End Sub

    Private Sub FormatHeader()
        ' Create Header Style
        Dim headerStyle As Style = CreateStyle()
        headerStyle.Font.IsBold = True
        headerStyle.ForegroundColor = BackColor
        headerStyle.Pattern = BackgroundType.Solid
        SetBorderStyle(headerStyle, CellBorderType.Thin, LineColor)

        ' Format Header Range
        Cells.CreateRange(HeaderRow, FirstColumn, 1, ColCount).ApplyStyle(headerStyle, AllStyleFlag)

        ' Set Autofilters
        Worksheet.AutoFilter.SetRange(HeaderRow, FirstColumn, LastColumn)
    End Sub

#End Region

#Region " Add Footer "

    ''' <summary>
    ''' With FooterRow 9: record count on rows 9–10, warning on row 11, exporter and date on rows
    ''' 12–13, and generator text on row 15.
    ''' </summary>
    Private Sub AddFooter()
        AddRecordCount(FooterRow)
        AddWarning(FooterRow + 2)
        AddExportInfo(FooterRow + 3)
        AddGeneratedBy(FooterRow + 6)
    End Sub

    Private Sub AddRecordCount(ByVal rowIndex As Integer)
        ' The first row is a quarter-height spacer and the text goes in the second. Both rows
        ' share the fill and outline border, and each row is merged separately.
        SetRowHeight(rowIndex, 0.25)

        ' Add record count and style the cell
        Dim rowTitle As String = $"Total Records: {RowCount}"

        ' Shows the total when the cap truncated the result, e.g. RowCount 1000 and RowTotal 2500
        ' give "Total Records: 1000 (of 2500)".
        If RowCount < RowTotal Then
            rowTitle = $"{rowTitle} (of {RowTotal})"
        End If

        Cells(rowIndex + 1, FirstColumn).PutValue(rowTitle)

        ' Style record count cells
        Dim style As Style = CreateStyle()
        style.Font.IsBold = True
        style.ForegroundColor = BackColor
        style.Pattern = BackgroundType.Solid

        Dim range As Range = Cells.CreateRange(rowIndex, FirstColumn, 2, ColCount)
        range.ApplyStyle(style, AllStyleFlag)

        'Set outline borders
        SetOutlineBorder(range)

        ' Merge cells across rows
        range = Cells.CreateRange(rowIndex, FirstColumn, 1, ColCount)
        range.Merge()

        range = Cells.CreateRange(rowIndex + 1, FirstColumn, 1, ColCount)
        range.Merge()

    End Sub

    Private Sub AddWarning(ByVal rowIndex As Integer)
        ' The height is set even when no warning is written, so the rows below keep the same
        ' spacing.
        SetRowHeight(rowIndex, 1.5)

        If RowCount < RowTotal Then
            ' Set row and cell value
            Dim cell As Cell = Cells(rowIndex, FirstColumn)
            Dim message As String = $"Warning: Export supports a maximum of {MaxRows} records."
            cell.PutValue(message)

            ' Style cell and font
            Dim style As Style = CopyStyle(cell)
            style.Font.Color = WarnColor
            style.Font.Size = 8
            style.VerticalAlignment = TextAlignmentType.Top
            cell.SetStyle(style)

            ' Set header bolded
            cell.Characters(0, "Warning: ".Length).Font.IsBold = True

            ' Merge cell across row
            MergeRow(rowIndex)
        End If
    End Sub

    Private Sub AddExportInfo(ByVal rowIndex As Integer)
        ' Set exported by value and cell format
        Dim dataCell As Cell = Cells(rowIndex, FirstColumn)
        dataCell.PutValue("Exported By")
        SetFontBold(dataCell)

        Dim user As User = User.GetCurrentUser()
        dataCell = Cells(rowIndex + 1, FirstColumn)
        dataCell.PutValue(user.DisplayName)

        Dim colIndex As Integer = LastColumn

        ' With a single column, LastColumn equals FirstColumn and the date would overwrite
        ' "Exported By", so it moves two columns right: column 1 becomes 3.
        If LastColumn = FirstColumn Then
            colIndex = FirstColumn + 2
        End If

        ' Set date exported and cell format
        dataCell = Cells(rowIndex, colIndex)
        dataCell.PutValue("Date Exported")
        Dim cellStyle As Style = CopyStyle(dataCell)
        cellStyle.Font.IsBold = True
        cellStyle.HorizontalAlignment = TextAlignmentType.Right
        dataCell.SetStyle(cellStyle)

        dataCell = Cells(rowIndex + 1, colIndex)
        ' Local time, shown in DATE_FORMAT.
        dataCell.PutValue(DateTime.Now)
        cellStyle = CopyStyle(dataCell)
        cellStyle.HorizontalAlignment = TextAlignmentType.Right
        cellStyle.Number = DATE_FORMAT
        dataCell.SetStyle(cellStyle)
    End Sub

    Private Sub AddGeneratedBy(ByVal rowIndex As Integer)
        ' Set row and cell value
        Dim cell As Cell = Cells(rowIndex, FirstColumn)
        Dim appName As String = Core.Application.Name
        Dim message As String = $"Export generated from {appName}"
        cell.PutValue(message)

        ' Style cell and font
        Dim style As Style = CopyStyle(cell)
        style.Font.Color = InfoColor
        style.Font.Size = 8
        style.Font.IsItalic = True
        cell.SetStyle(style)

        ' Merge cell across row
        MergeRow(rowIndex)
    End Sub

#End Region

#Region " Common Styling/Formatting Methods "

    Private Function CopyStyle(ByVal src As Cell) As Style
        Return CopyStyle(src.GetStyle())
    End Function

    Private Function CopyStyle(ByVal src As Style) As Style
        Dim newStyle As Style = CreateStyle()
        newStyle.Copy(src)

        Return newStyle
    End Function

    Private Function CreateStyle() As Style
        Return Workbook.CreateStyle()
    End Function

    ''' <summary>
    ''' Spans ColCount columns from FirstColumn, matching the table width.
    ''' </summary>
    Private Sub MergeRow(ByVal rowIndex As Integer)
        Cells.CreateRange(rowIndex, FirstColumn, 1, ColCount).Merge()
    End Sub

    Private Sub SetBorderStyle(ByVal style As Style, ByVal type As CellBorderType, ByVal color As Color)
        With style
            .Borders(BorderType.BottomBorder).Color = color
            .Borders(BorderType.BottomBorder).LineStyle = type
            .Borders(BorderType.LeftBorder).Color = color
            .Borders(BorderType.LeftBorder).LineStyle = type
            .Borders(BorderType.RightBorder).Color = color
            .Borders(BorderType.RightBorder).LineStyle = type
            .Borders(BorderType.TopBorder).Color = color
            .Borders(BorderType.TopBorder).LineStyle = type
        End With
    End Sub

    Private Sub SetFontBold(ByVal cell As Cell)
        Dim style As Style = CopyStyle(cell)
        style.Font.IsBold = True
        cell.SetStyle(style)
    End Sub

    Private Sub SetFontItalic(ByVal cell As Cell)
        Dim style As Style = CopyStyle(cell)
        style.Font.IsItalic = True
        cell.SetStyle(style)
    End Sub

    Private Sub SetOutlineBorder(ByVal range As Range)
        range.SetOutlineBorder(BorderType.TopBorder, CellBorderType.Thin, LineColor)
        range.SetOutlineBorder(BorderType.BottomBorder, CellBorderType.Thin, LineColor)
        range.SetOutlineBorder(BorderType.LeftBorder, CellBorderType.Thin, LineColor)
        range.SetOutlineBorder(BorderType.RightBorder, CellBorderType.Thin, LineColor)
    End Sub

    ''' <summary>
    ''' Height is a multiple of the sheet's standard row height, e.g. 2 for the title and 0.25 for
    ''' the spacer.
    ''' </summary>
    Private Sub SetRowHeight(ByVal rowIndex As Integer, ByVal factor As Double)
        Cells.SetRowHeight(rowIndex, Cells.StandardHeight * factor)
    End Sub

#End Region

End Class
