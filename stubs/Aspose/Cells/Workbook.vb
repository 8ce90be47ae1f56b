' Stand-in for Aspose.Cells (a paid library, not to be had here): the workbook, its worksheets and the
' licence call that the project makes, handing the real work on to NPOI's XSSF (.xlsx / .xlsm).
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Aspose.Cells

    ''' <summary>The stand-in has nothing to license: setting a licence changes nothing.</summary>
    Public Class License
        Public Sub SetLicense(ByVal path As String)
        End Sub
    End Class

    Public Enum SaveFormat
        Xlsx
        Xlsm
    End Enum

    Public Enum FileFormatType
        Xlsx
        Xlsm
    End Enum

    Public Enum SheetType
        Worksheet
        Chart
        Dialog
    End Enum

    Public Class Workbook

        Friend ReadOnly Book As XSSFWorkbook

        ' NPOI cell styles and fonts made from Style objects, by what they hold, so that a style
        ' applied to many cells stays one entry of the workbook.
        Friend ReadOnly StyleCache As New Dictionary(Of String, ICellStyle)
        Friend ReadOnly FontCache As New Dictionary(Of String, IFont)

        ''' <summary>A new workbook holds no worksheet until one is added.</summary>
        Public Sub New()
            Book = New XSSFWorkbook()
        End Sub

        ''' <summary>Reads a whole .xlsx or .xlsm workbook; the stream may be closed afterwards.</summary>
        Public Sub New(ByVal stream As Stream)
            Book = New XSSFWorkbook(stream)
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection
            Get
                Return New WorksheetCollection(Me)
            End Get
        End Property

        Public ReadOnly Property FileFormat As FileFormatType
            Get
                Return If(Book.IsMacroEnabled(), FileFormatType.Xlsm, FileFormatType.Xlsx)
            End Get
        End Property

        Public ReadOnly Property DefaultStyle As Style
            Get
                Return New Style(Me, Book.GetCellStyleAt(0))
            End Get
        End Property

        Public Function CreateStyle() As Style
            Return New Style(Me, Nothing)
        End Function

        ''' <summary>
        ''' Evaluates every formula and stores its result in the cell. A function that NPOI does not
        ''' evaluate keeps the result the file held; Excel recalculates all on opening.
        ''' </summary>
        Public Sub CalculateFormula()
            Dim evaluator = Book.GetCreationHelper().CreateFormulaEvaluator()
            For Each sheet As ISheet In Book
                For Each row As IRow In sheet
                    For Each cell In row.Cells
                        If cell.CellType = CellType.Formula Then
                            Try
                                evaluator.EvaluateFormulaCell(cell)
                            Catch ex As NotImplementedException
                            End Try
                        End If
                    Next
                Next
            Next
            Book.SetForceFormulaRecalculation(True)
        End Sub

        Public Sub Save(ByVal stream As Stream, ByVal format As SaveFormat)
            Book.WorkbookType = If(format = SaveFormat.Xlsm, XSSFWorkbookType.XLSM, XSSFWorkbookType.XLSX)
            ' Written through a buffer, so that the caller's stream stays open.
            Using buffer As New MemoryStream()
                Book.Write(buffer, True)
                buffer.WriteTo(stream)
            End Using
        End Sub

        Public Sub Save(ByVal fileName As String, ByVal format As SaveFormat)
            Using stream = File.Create(fileName)
                Save(stream, format)
            End Using
        End Sub

    End Class

    Public Class WorksheetCollection
        Implements IEnumerable(Of Worksheet)

        Private ReadOnly Workbook As Workbook

        Friend Sub New(ByVal workbook As Workbook)
            Me.Workbook = workbook
        End Sub

        Private ReadOnly Property Book As XSSFWorkbook
            Get
                Return Workbook.Book
            End Get
        End Property

        ''' <summary>The worksheet of that name (any case), or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Worksheet
            Get
                Dim sheet = Book.GetSheet(name)
                Return If(sheet Is Nothing, Nothing, New Worksheet(Workbook, sheet))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Worksheet
            Get
                Return New Worksheet(Workbook, Book.GetSheetAt(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Book.NumberOfSheets
            End Get
        End Property

        Public WriteOnly Property ActiveSheetIndex As Integer
            Set(ByVal value As Integer)
                Book.SetActiveSheet(value)
            End Set
        End Property

        ''' <summary>Adds a worksheet named SheetN at the end and returns its index.</summary>
        Public Function Add(ByVal type As SheetType) As Integer
            Dim n = Book.NumberOfSheets + 1
            While Book.GetSheet("Sheet" & n) IsNot Nothing
                n += 1
            End While
            Return Book.GetSheetIndex(Book.CreateSheet("Sheet" & n))
        End Function

        ''' <summary>Copies the named worksheet to the end of the workbook and returns the copy's index.</summary>
        Public Function AddCopy(ByVal name As String) As Integer
            Return Book.GetSheetIndex(Book.CloneSheet(Book.GetSheetIndex(name)))
        End Function

        Public Sub RemoveAt(ByVal name As String)
            Book.RemoveSheetAt(Book.GetSheetIndex(name))
        End Sub

        ''' <summary>The range a workbook name refers to, or Nothing when no such name refers to cells.</summary>
        Public Function GetRangeByName(ByVal name As String) As Range
            Dim nm = Book.GetName(name)
            If nm Is Nothing OrElse String.IsNullOrEmpty(nm.RefersToFormula) Then Return Nothing
            Dim area As NPOI.SS.Util.AreaReference
            Try
                area = New NPOI.SS.Util.AreaReference(nm.RefersToFormula, Book.SpreadsheetVersion)
            Catch ex As ArgumentException
                Return Nothing
            End Try
            Dim first = area.FirstCell
            Dim last = area.LastCell
            Dim sheet = If(first.SheetName Is Nothing, Book.GetSheetAt(Math.Max(nm.SheetIndex, 0)), Book.GetSheet(first.SheetName))
            If sheet Is Nothing Then Return Nothing
            Return New Range(New Worksheet(Workbook, sheet), first.Row, first.Col, last.Row - first.Row + 1, last.Col - first.Col + 1)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Worksheet) Implements IEnumerable(Of Worksheet).GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
