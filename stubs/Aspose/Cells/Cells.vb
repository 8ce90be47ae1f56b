' Stand-in for Aspose.Cells (a paid library, not to be had here): the cells of a worksheet, single
' cells, ranges and cell names, handing the real work on to NPOI's XSSF. Reading a cell never creates
' it; writing or styling one does.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports NPOI.SS
Imports NPOI.SS.Formula
Imports NPOI.SS.UserModel
Imports NPOI.OpenXmlFormats.Spreadsheet
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Aspose.Cells

    Public Enum CellValueType
        IsNull
        IsString
        IsNumeric
        IsDateTime
        IsBool
        IsError
    End Enum

    ''' <summary>
    ''' Only Down and Up exist in this stub, whereas Aspose's ShiftType also has Left, Right and
    ''' None.
    ''' </summary>
    Public Enum ShiftType
        Down
        Up
    End Enum

    Public Class Cells

        Friend ReadOnly Worksheet As Worksheet

        Friend Sub New(ByVal worksheet As Worksheet)
            Me.Worksheet = worksheet
        End Sub

        Private ReadOnly Property Sheet As XSSFSheet
            Get
                Return Worksheet.Sheet
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer) As Cell
            Get
                Return New Cell(Me, row, column)
            End Get
        End Property

        ''' <summary>The cell of that name, e.g. "B5".</summary>
        Default Public ReadOnly Property Item(ByVal cellName As String) As Cell
            Get
                Dim row, column As Integer
                CellsHelper.CellNameToIndex(cellName, row, column)
                Return New Cell(Me, row, column)
            End Get
        End Property

        Public ReadOnly Property Rows(ByVal index As Integer) As Row
            Get
                Return New Row(Me, index)
            End Get
        End Property

        ''' <summary>The last row holding a value (zero-based), or -1 when none does.</summary>
        Public ReadOnly Property MaxDataRow As Integer
            Get
                For r = Sheet.LastRowNum To 0 Step -1
                    Dim row = Sheet.GetRow(r)
                    If row IsNot Nothing AndAlso row.Cells.Any(Function(c) c.CellType <> CellType.Blank) Then Return r
                Next
                Return -1
            End Get
        End Property

        ''' <summary>The last column holding a value (zero-based), or -1 when none does.</summary>
        Public ReadOnly Property MaxDataColumn As Integer
            Get
                Dim max = -1
                For Each row As IRow In Sheet
                    For Each c In row.Cells
                        If c.CellType <> CellType.Blank AndAlso c.ColumnIndex > max Then max = c.ColumnIndex
                    Next
                Next
                Return max
            End Get
        End Property

        ''' <summary>The standard row height, in points.</summary>
        Public ReadOnly Property StandardHeight As Double
            Get
                Return Sheet.DefaultRowHeightInPoints
            End Get
        End Property

        Public Function CreateRange(ByVal firstRow As Integer, ByVal firstColumn As Integer, ByVal totalRows As Integer, ByVal totalColumns As Integer) As Range
            Return New Range(Worksheet, firstRow, firstColumn, totalRows, totalColumns)
        End Function

        Public Sub SetColumnWidthPixel(ByVal column As Integer, ByVal pixels As Integer)
            ' Excel keeps widths in characters of the default font, 7 pixels each.
            Dim col = ColumnEntry(CUInt(column + 1))
            col.width = Math.Truncate(pixels / 7.0 * 256) / 256
            col.customWidth = True
        End Sub

        ''' <summary>The height is in points.</summary>
        Public Sub SetRowHeight(ByVal row As Integer, ByVal height As Double)
            MakeRow(row).HeightInPoints = CSng(height)
        End Sub

        ''' <summary>Styles every cell of the worksheet, those to come included (through column styles).</summary>
        Public Sub ApplyStyle(ByVal style As Style, ByVal flag As StyleFlag)
            For Each row As IRow In Sheet
                For Each c In row.Cells
                    c.CellStyle = style.ToCellStyle(c.CellStyle, flag)
                Next
            Next
            Dim index = CUInt(style.ToCellStyle(Worksheet.Workbook.Book.GetCellStyleAt(0), flag).Index)
            Dim cols = ColumnEntries()
            Dim nextColumn = 1UI
            For Each col In cols.GetColList().ToList()
                If col.min > nextColumn Then AddColumns(cols, nextColumn, col.min - 1UI).style = index
                col.style = index
                nextColumn = col.max + 1UI
            Next
            If nextColumn <= LastColumn Then AddColumns(cols, nextColumn, LastColumn).style = index
            SortColumns(cols)
        End Sub

        Private Const LastColumn As UInteger = 16384

        ''' <summary>The worksheet's column entries (each a run of columns, one-based, in order).</summary>
        Private Function ColumnEntries() As CT_Cols
            Dim ct = Sheet.GetCTWorksheet()
            Return If(ct.sizeOfColsArray() = 0, ct.AddNewCols(), ct.GetColsArray(0))
        End Function

        Private Function AddColumns(ByVal cols As CT_Cols, ByVal min As UInteger, ByVal max As UInteger, Optional ByVal model As CT_Col = Nothing) As CT_Col
            Dim col = cols.AddNewCol()
            col.min = min
            col.max = max
            col.width = If(model Is Nothing, Sheet.DefaultColumnWidth + 5 / 7.0, model.width)
            If model IsNot Nothing Then
                col.style = model.style
                col.customWidth = model.customWidth
                col.hidden = model.hidden
            End If
            Return col
        End Function

        Private Shared Sub SortColumns(ByVal cols As CT_Cols)
            cols.SetColArray(cols.GetColList().OrderBy(Function(c) c.min).ToArray())
        End Sub

        ''' <summary>The entry of that one column (one-based), split out of a run of columns if need be.</summary>
        Private Function ColumnEntry(ByVal column As UInteger) As CT_Col
            Dim cols = ColumnEntries()
            Dim col = cols.GetColList().FirstOrDefault(Function(c) c.min <= column AndAlso column <= c.max)
            If col Is Nothing Then
                col = AddColumns(cols, column, column)
            Else
                If col.min < column Then AddColumns(cols, col.min, column - 1UI, col)
                If col.max > column Then AddColumns(cols, column + 1UI, col.max, col)
                col.min = column
                col.max = column
            End If
            SortColumns(cols)
            Return col
        End Function

        ''' <summary>The style that the column's entry gives its new cells, or Nothing.</summary>
        Friend Function ColumnStyle(ByVal column As Integer) As ICellStyle
            Dim ct = Sheet.GetCTWorksheet()
            If ct.sizeOfColsArray() = 0 Then Return Nothing
            Dim col = ct.GetColsArray(0).GetColList().FirstOrDefault(Function(c) c.min <= column + 1 AndAlso column + 1 <= c.max)
            If col Is Nothing OrElse Not col.IsSetStyle() Then Return Nothing
            Return Worksheet.Workbook.Book.GetCellStyleAt(CInt(col.style))
        End Function

        ''' <summary>Inserts the area's cells, shifting the cells below them down.</summary>
        Public Sub InsertRange(ByVal area As CellArea, ByVal shift As ShiftType)
            ' The shift argument is ignored in this stub, and the cells below the area always move
            ' down by the area's height; Aspose instead moves cells right when given
            ' ShiftType.Right.
            MoveDown(area.StartRow, area.StartColumn, area.EndColumn, area.EndRow - area.StartRow + 1)
        End Sub

        ''' <summary>Deletes the area's cells, shifting the cells below them up.</summary>
        Public Sub DeleteRange(ByVal startRow As Integer, ByVal startColumn As Integer, ByVal endRow As Integer, ByVal endColumn As Integer, ByVal shift As ShiftType)
            ' The shift argument is ignored in this stub, and the cells below the area always move
            ' up by the deleted height; Aspose instead moves cells left when given ShiftType.Left.
            For i = Sheet.NumMergedRegions - 1 To 0 Step -1
                Dim m = Sheet.GetMergedRegion(i)
                If m.FirstRow >= startRow AndAlso m.LastRow <= endRow AndAlso m.FirstColumn >= startColumn AndAlso m.LastColumn <= endColumn Then Sheet.RemoveMergedRegion(i)
            Next
            For r = startRow To endRow
                Dim row = Sheet.GetRow(r)
                If row Is Nothing Then Continue For
                For c = startColumn To endColumn
                    Dim cell = row.GetCell(c)
                    If cell IsNot Nothing Then row.RemoveCell(cell)
                Next
            Next
            MoveDown(endRow + 1, startColumn, endColumn, -(endRow - startRow + 1))
        End Sub

        ''' <summary>
        ''' Moves the cells of the columns from rows fromRow on by delta rows. When no other column
        ''' holds cells there, whole rows move (NPOI then mends formulas, merges and comments too).
        ''' </summary>
        Private Sub MoveDown(ByVal fromRow As Integer, ByVal firstColumn As Integer, ByVal lastColumn As Integer, ByVal delta As Integer)
            If Sheet.PhysicalNumberOfRows = 0 OrElse fromRow > Sheet.LastRowNum Then Return
            Dim last = Sheet.LastRowNum
            Dim touched = Enumerable.Range(Math.Min(fromRow, fromRow + delta), last - Math.Min(fromRow, fromRow + delta) + 1)
            Dim wholeRows = touched.All(Function(r) Sheet.GetRow(r) Is Nothing OrElse Sheet.GetRow(r).Cells.All(Function(c) c.ColumnIndex >= firstColumn AndAlso c.ColumnIndex <= lastColumn))
            If wholeRows Then
                Sheet.ShiftRows(fromRow, last, delta)
                Return
            End If

            Dim policy As New CellCopyPolicy()
            Dim rows = Enumerable.Range(fromRow, last - fromRow + 1)
            If delta > 0 Then rows = rows.Reverse()
            For Each r In rows
                Dim source = Sheet.GetRow(r)
                If source Is Nothing Then Continue For
                Dim target = MakeRow(r + delta)
                For c = firstColumn To lastColumn
                    Dim old = target.GetCell(c)
                    If old IsNot Nothing Then target.RemoveCell(old)
                    Dim cell = source.GetCell(c)
                    If cell IsNot Nothing Then
                        DirectCast(target.CreateCell(c), XSSFCell).CopyCellFrom(cell, policy)
                        source.RemoveCell(cell)
                    End If
                Next
            Next
            Dim merged As New List(Of CellRangeAddress)
            For i = Sheet.NumMergedRegions - 1 To 0 Step -1
                Dim m = Sheet.GetMergedRegion(i)
                If m.FirstRow >= fromRow AndAlso m.FirstColumn >= firstColumn AndAlso m.LastColumn <= lastColumn Then
                    merged.Add(m)
                    Sheet.RemoveMergedRegion(i)
                End If
            Next
            For Each m In merged
                Sheet.AddMergedRegion(New CellRangeAddress(m.FirstRow + delta, m.LastRow + delta, m.FirstColumn, m.LastColumn))
            Next
        End Sub

        Friend Function MakeRow(ByVal row As Integer) As IRow
            Return If(Sheet.GetRow(row), Sheet.CreateRow(row))
        End Function

        ''' <summary>The NPOI cell, made when missing with its row's or column's style.</summary>
        Friend Function Make(ByVal row As Integer, ByVal column As Integer) As ICell
            Dim r = MakeRow(row)
            Dim c = r.GetCell(column)
            If c Is Nothing Then
                c = r.CreateCell(column)
                Dim inherited = If(r.RowStyle, ColumnStyle(column))
                If inherited IsNot Nothing Then c.CellStyle = inherited
            End If
            Return c
        End Function

        Friend Function Peek(ByVal row As Integer, ByVal column As Integer) As ICell
            Dim r = Sheet.GetRow(row)
            Return If(r Is Nothing, Nothing, r.GetCell(column))
        End Function

    End Class

    Public Class Row

        Private ReadOnly Cells As Cells
        Private ReadOnly Index As Integer

        Friend Sub New(ByVal cells As Cells, ByVal index As Integer)
            Me.Cells = cells
            Me.Index = index
        End Sub

        ''' <summary>Styles the cells that the row holds.</summary>
        Public Sub ApplyStyle(ByVal style As Style, ByVal flag As StyleFlag)
            Dim row = Cells.Worksheet.Sheet.GetRow(Index)
            If row Is Nothing Then Return
            For Each c In row.Cells
                c.CellStyle = style.ToCellStyle(c.CellStyle, flag)
            Next
        End Sub

    End Class

    Public Class Cell

        Private ReadOnly Cells As Cells
        Private ReadOnly RowIndex As Integer
        Private ReadOnly ColumnIndex As Integer

        Friend Sub New(ByVal cells As Cells, ByVal row As Integer, ByVal column As Integer)
            Me.Cells = cells
            RowIndex = row
            ColumnIndex = column
        End Sub

        Private Function Peek() As ICell
            Return Cells.Peek(RowIndex, ColumnIndex)
        End Function

        ''' <summary>The kind of value held; a formula's is that of its last result.</summary>
        Private Shared Function Kind(ByVal c As ICell) As CellType
            If c Is Nothing Then Return CellType.Blank
            Return If(c.CellType = CellType.Formula, c.CachedFormulaResultType, c.CellType)
        End Function

        Public ReadOnly Property Type As CellValueType
            Get
                Dim c = Peek()
                Select Case Kind(c)
                    Case CellType.String : Return CellValueType.IsString
                    Case CellType.Boolean : Return CellValueType.IsBool
                    Case CellType.Error : Return CellValueType.IsError
                    Case CellType.Numeric : Return If(DateUtil.IsCellDateFormatted(c), CellValueType.IsDateTime, CellValueType.IsNumeric)
                    Case Else : Return CellValueType.IsNull
                End Select
            End Get
        End Property

        ''' <summary>The value as the cell shows it (numbers and dates in the cell's format); empty when blank.</summary>
        Public ReadOnly Property StringValue As String
            Get
                Dim c = Peek()
                If c Is Nothing Then Return String.Empty
                Dim formatter As New DataFormatter(CultureInfo.CurrentCulture)
                formatter.UseCachedValuesForFormulaCells = True
                Return formatter.FormatCellValue(c)
            End Get
        End Property

        ''' <summary>A number's whole part.</summary>
        Public ReadOnly Property IntValue As Integer
            Get
                Dim c = Peek()
                Return If(c Is Nothing, 0, CInt(Math.Truncate(c.NumericCellValue)))
            End Get
        End Property

        ''' <summary>Nothing, a String, a Double, a DateTime or a Boolean (an error as its text).</summary>
        Public ReadOnly Property Value As Object
            Get
                Dim c = Peek()
                Select Case Kind(c)
                    Case CellType.String : Return c.StringCellValue
                    Case CellType.Boolean : Return c.BooleanCellValue
                    Case CellType.Error : Return FormulaError.ForInt(c.ErrorCellValue).String
                    Case CellType.Numeric
                        If DateUtil.IsCellDateFormatted(c) Then Return c.DateCellValue.Value
                        Return c.NumericCellValue
                    Case Else : Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Puts a value in place of whatever the cell held (a formula too). Nothing empties it; a
        ''' date gets the short date format when the cell has no date format.
        ''' </summary>
        Public Sub PutValue(ByVal value As Object)
            Dim c = If(value Is Nothing OrElse TypeOf value Is DBNull, Peek(), Cells.Make(RowIndex, ColumnIndex))
            If c Is Nothing Then Return
            If c.CellType = CellType.Formula Then c.RemoveFormula()
            Select Case True
                Case value Is Nothing, TypeOf value Is DBNull
                    c.SetBlank()
                Case TypeOf value Is String
                    c.SetCellValue(CStr(value))
                Case TypeOf value Is Boolean
                    c.SetCellValue(CBool(value))
                Case TypeOf value Is DateTime
                    c.SetCellValue(CDate(value))
                    If Not DateUtil.IsCellDateFormatted(c) Then
                        Dim s = New Style(Cells.Worksheet.Workbook, c.CellStyle)
                        s.Number = 14
                        c.CellStyle = s.ToCellStyle(c.CellStyle, Nothing)
                    End If
                Case TypeOf value Is Byte, TypeOf value Is SByte, TypeOf value Is Short, TypeOf value Is UShort,
                     TypeOf value Is Integer, TypeOf value Is UInteger, TypeOf value Is Long, TypeOf value Is ULong,
                     TypeOf value Is Single, TypeOf value Is Double, TypeOf value Is Decimal
                    c.SetCellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture))
                Case Else
                    c.SetCellValue(value.ToString())
            End Select
        End Sub

        ''' <summary>Gives the cell the whole style.</summary>
        Public Sub SetStyle(ByVal style As Style)
            Dim c = Cells.Make(RowIndex, ColumnIndex)
            c.CellStyle = style.ToCellStyle(c.CellStyle, Nothing)
        End Sub

        ''' <summary>A style that starts as the cell's own (its column's for a cell not made yet); changing it leaves the cell as it is.</summary>
        Public Function GetStyle() As Style
            Dim c = Peek()
            Return New Style(Cells.Worksheet.Workbook, If(c Is Nothing, Cells.ColumnStyle(ColumnIndex), c.CellStyle))
        End Function

        ''' <summary>Some characters of the cell's text, whose font is set apart from the cell's.</summary>
        Public Function Characters(ByVal startIndex As Integer, ByVal length As Integer) As FontSetting
            Return New FontSetting(New Font(Sub(font) ApplyFont(startIndex, length, font)))
        End Function

        Private Sub ApplyFont(ByVal startIndex As Integer, ByVal length As Integer, ByVal font As Font)
            Dim c = Cells.Make(RowIndex, ColumnIndex)
            Dim workbook = Cells.Worksheet.Workbook
            Dim text = DirectCast(c.RichStringCellValue, XSSFRichTextString)
            text.ApplyFont(startIndex, startIndex + length, font.ToFont(workbook, DirectCast(c.CellStyle, XSSFCellStyle).GetFont(), all:=True))
            c.SetCellValue(text)
        End Sub

    End Class

    Public Class FontSetting

        Public ReadOnly Property Font As Font

        Friend Sub New(ByVal font As Font)
            Me.Font = font
        End Sub

    End Class

    Public Class Range

        Private ReadOnly Worksheet As Worksheet
        Public ReadOnly Property FirstRow As Integer
        Public ReadOnly Property FirstColumn As Integer
        Private ReadOnly RowCount As Integer
        Private ReadOnly ColumnCount As Integer

        Friend Sub New(ByVal worksheet As Worksheet, ByVal firstRow As Integer, ByVal firstColumn As Integer, ByVal rowCount As Integer, ByVal columnCount As Integer)
            Me.Worksheet = worksheet
            Me.FirstRow = firstRow
            Me.FirstColumn = firstColumn
            Me.RowCount = rowCount
            Me.ColumnCount = columnCount
        End Sub

        Private ReadOnly Property Sheet As XSSFSheet
            Get
                Return Worksheet.Sheet
            End Get
        End Property

        Private ReadOnly Property LastRow As Integer
            Get
                Return FirstRow + RowCount - 1
            End Get
        End Property

        Private ReadOnly Property LastColumn As Integer
            Get
                Return FirstColumn + ColumnCount - 1
            End Get
        End Property

        Public Sub ApplyStyle(ByVal style As Style, ByVal flag As StyleFlag)
            Dim cells = Worksheet.Cells
            For r = FirstRow To LastRow
                For col = FirstColumn To LastColumn
                    Dim c = cells.Make(r, col)
                    c.CellStyle = style.ToCellStyle(c.CellStyle, flag)
                Next
            Next
        End Sub

        Public Sub Merge()
            If RowCount > 1 OrElse ColumnCount > 1 Then
                Sheet.AddMergedRegion(New CellRangeAddress(FirstRow, LastRow, FirstColumn, LastColumn))
            End If
        End Sub

        ''' <summary>Sets one side's border on the cells along that side of the range.</summary>
        Public Sub SetOutlineBorder(ByVal side As BorderType, ByVal line As CellBorderType, ByVal color As System.Drawing.Color)
            Dim cells = Worksheet.Cells
            For r = FirstRow To LastRow
                For col = FirstColumn To LastColumn
                    Dim edge = (side = BorderType.TopBorder AndAlso r = FirstRow) OrElse (side = BorderType.BottomBorder AndAlso r = LastRow) OrElse
                               (side = BorderType.LeftBorder AndAlso col = FirstColumn) OrElse (side = BorderType.RightBorder AndAlso col = LastColumn)
                    If Not edge Then Continue For
                    Dim c = cells.Make(r, col)
                    Dim style = New Style(Worksheet.Workbook, c.CellStyle)
                    style.Borders(side).LineStyle = line
                    style.Borders(side).Color = color
                    c.CellStyle = style.ToCellStyle(c.CellStyle, Nothing)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Copies the source range's cells (values, styles, formulas moved as Excel moves them) and
        ''' its merged cells here.
        ''' </summary>
        Public Sub Copy(ByVal source As Range)
            Dim book = Worksheet.Workbook.Book
            Dim cells = Worksheet.Cells
            Dim rows = FirstRow - source.FirstRow
            Dim columns = FirstColumn - source.FirstColumn
            Dim policy As New CellCopyPolicy()
            For r = source.FirstRow To source.LastRow
                For col = source.FirstColumn To source.LastColumn
                    Dim from = source.Worksheet.Cells.Peek(r, col)
                    If from Is Nothing Then
                        Dim old = cells.Peek(r + rows, col + columns)
                        If old IsNot Nothing Then old.Row.RemoveCell(old)
                        Continue For
                    End If
                    Dim target = DirectCast(cells.Make(r + rows, col + columns), XSSFCell)
                    target.CopyCellFrom(from, policy)
                    If from.CellType = CellType.Formula Then
                        target.CellFormula = CellsHelper.MoveFormula(book, book.GetSheetIndex(source.Sheet), from.CellFormula, rows, columns)
                    End If
                Next
            Next
            For Each m In source.Sheet.MergedRegions
                If m.FirstRow >= source.FirstRow AndAlso m.LastRow <= source.LastRow AndAlso m.FirstColumn >= source.FirstColumn AndAlso m.LastColumn <= source.LastColumn Then
                    Sheet.AddMergedRegion(New CellRangeAddress(m.FirstRow + rows, m.LastRow + rows, m.FirstColumn + columns, m.LastColumn + columns))
                End If
            Next
        End Sub

    End Class

    ''' <summary>A block of cells by its zero-based corners.</summary>
    Public Structure CellArea
        Public StartRow As Integer
        Public StartColumn As Integer
        Public EndRow As Integer
        Public EndColumn As Integer

        Public Shared Function CreateCellArea(ByVal startRow As Integer, ByVal startColumn As Integer, ByVal endRow As Integer, ByVal endColumn As Integer) As CellArea
            Return New CellArea With {.StartRow = startRow, .StartColumn = startColumn, .EndRow = endRow, .EndColumn = endColumn}
        End Function
    End Structure

    Public NotInheritable Class CellsHelper

        Private Shared ReadOnly CellName As New Regex("^\$?[A-Za-z]{1,3}\$?[0-9]{1,7}$")

        Private Sub New()
        End Sub

        ''' <summary>"B5" gives row 4, column 1. Anything but a cell name throws.</summary>
        Public Shared Sub CellNameToIndex(ByVal cellName As String, ByRef row As Integer, ByRef column As Integer)
            If cellName Is Nothing OrElse Not CellsHelper.CellName.IsMatch(cellName) Then
                Throw New ArgumentException($"Invalid cell name: {cellName}")
            End If
            Dim ref = New CellReference(cellName)
            If ref.Col > SpreadsheetVersion.EXCEL2007.LastColumnIndex OrElse ref.Row > SpreadsheetVersion.EXCEL2007.LastRowIndex OrElse ref.Row < 0 Then
                Throw New ArgumentException($"Invalid cell name: {cellName}")
            End If
            row = ref.Row
            column = ref.Col
        End Sub

        ''' <summary>Row 4, column 1 gives "B5".</summary>
        Public Shared Function CellIndexToName(ByVal row As Integer, ByVal column As Integer) As String
            Return New CellReference(row, column).FormatAsString()
        End Function

        ''' <summary>A formula of the given sheet as it reads once copied rows down and columns right.</summary>
        Friend Shared Function MoveFormula(ByVal book As XSSFWorkbook, ByVal sheetIndex As Integer, ByVal formula As String, ByVal rows As Integer, ByVal columns As Integer) As String
            Dim evaluation = XSSFEvaluationWorkbook.Create(book)
            Dim tokens = FormulaParser.Parse(formula, evaluation, FormulaType.Cell, sheetIndex)
            Dim name = book.GetSheetName(sheetIndex)
            Dim version = SpreadsheetVersion.EXCEL2007
            If rows <> 0 Then FormulaShifter.CreateForRowCopy(sheetIndex, name, 0, version.LastRowIndex, rows, version).AdjustFormula(tokens, sheetIndex)
            If columns <> 0 Then FormulaShifter.CreateForColumnCopy(sheetIndex, name, 0, version.LastColumnIndex, columns, version).AdjustFormula(tokens, sheetIndex)
            Return FormulaRenderer.ToFormulaString(evaluation, tokens)
        End Function

    End Class

End Namespace
