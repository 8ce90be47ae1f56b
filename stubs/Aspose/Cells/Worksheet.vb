' Stand-in for Aspose.Cells (a paid library, not to be had here): a worksheet with its comments, page
' setup and auto filter, handing the real work on to NPOI's XSSF.
Imports System.Drawing
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Aspose.Cells

    Public Class Worksheet

        Friend ReadOnly Workbook As Workbook
        Friend ReadOnly Sheet As XSSFSheet

        Friend Sub New(ByVal workbook As Workbook, ByVal sheet As ISheet)
            Me.Workbook = workbook
            Me.Sheet = DirectCast(sheet, XSSFSheet)
        End Sub

        Public Property Name As String
            Get
                Return Sheet.SheetName
            End Get
            Set(ByVal value As String)
                Workbook.Book.SetSheetName(Workbook.Book.GetSheetIndex(Sheet), value)
            End Set
        End Property

        Public ReadOnly Property Type As SheetType
            Get
                If TypeOf Sheet Is XSSFChartSheet Then Return SheetType.Chart
                If TypeOf Sheet Is XSSFDialogsheet Then Return SheetType.Dialog
                Return SheetType.Worksheet
            End Get
        End Property

        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(Me)
            End Get
        End Property

        ''' <summary>Selects one cell by its name, e.g. "A1".</summary>
        Public WriteOnly Property ActiveCell As String
            Set(ByVal value As String)
                ' In this stub ActiveCell can only be set, whereas Aspose.Cells also lets it be
                ' read.
                Sheet.ActiveCell = New CellAddress(value)
            End Set
        End Property

        ''' <summary>Color.Empty takes the tab's colour away.</summary>
        Public WriteOnly Property TabColor As Color
            Set(ByVal value As Color)
                ' In this stub TabColor can only be set, whereas Aspose.Cells also lets it be
                ' read.
                If value.IsEmpty Then
                    Dim pr = Sheet.GetCTWorksheet().sheetPr
                    If pr IsNot Nothing Then pr.tabColor = Nothing
                Else
                    Sheet.TabColor = Style.ToXssf(value)
                End If
            End Set
        End Property

        Public ReadOnly Property Comments As CommentCollection
            Get
                Return New CommentCollection(Me)
            End Get
        End Property

        Public Sub ClearComments()
            For Each address In Sheet.GetCellComments().Keys.ToList()
                Cells.Make(address.Row, address.Column).RemoveCellComment()
            Next
        End Sub

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(Sheet)
            End Get
        End Property

        Public ReadOnly Property AutoFilter As AutoFilter
            Get
                Return New AutoFilter(Sheet)
            End Get
        End Property

    End Class

    Public Class CommentCollection

        Private ReadOnly Worksheet As Worksheet

        Friend Sub New(ByVal worksheet As Worksheet)
            Me.Worksheet = worksheet
        End Sub

        ''' <summary>The comment on that cell, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer) As Comment
            Get
                Dim c = Worksheet.Sheet.GetCellComment(New CellAddress(row, column))
                Return If(c Is Nothing, Nothing, New Comment(c))
            End Get
        End Property

        ''' <summary>Adds an empty comment to the cell, its box three columns wide and four rows high, and returns its index.</summary>
        Public Function Add(ByVal row As Integer, ByVal column As Integer) As Integer
            Dim sheet = Worksheet.Sheet
            Dim anchor = Worksheet.Workbook.Book.GetCreationHelper().CreateClientAnchor()
            anchor.Col1 = column + 1
            anchor.Col2 = column + 4
            anchor.Row1 = row
            anchor.Row2 = row + 4
            Dim c = sheet.CreateDrawingPatriarch().CreateCellComment(anchor)
            c.String = New XSSFRichTextString(String.Empty)
            Worksheet.Cells.Make(row, column).CellComment = c
            Return sheet.GetCellComments().Count - 1
        End Function

    End Class

    Public Class Comment

        Private ReadOnly Inner As IComment

        Friend Sub New(ByVal inner As IComment)
            Me.Inner = inner
        End Sub

        Public Property Note As String
            Get
                Return If(Inner.String Is Nothing, String.Empty, Inner.String.String)
            End Get
            Set(ByVal value As String)
                Inner.String = New XSSFRichTextString(value)
            End Set
        End Property

        ''' <summary>
        ''' NPOI cannot fit a comment's box to its text: the box keeps the size it was given when
        ''' the comment was added.
        ''' </summary>
        Public WriteOnly Property AutoSize As Boolean
            Set(ByVal value As Boolean)
            End Set
        End Property

    End Class

    Public Enum PageOrientationType
        Landscape
    End Enum

    ''' <summary>The values are Excel's paper size codes.</summary>
    Public Enum PaperSizeType
        PaperLetter = 1
    End Enum

    ''' <summary>Margins are in inches, as NPOI keeps them.</summary>
    Public Class PageSetup

        Private ReadOnly Sheet As XSSFSheet

        Friend Sub New(ByVal sheet As XSSFSheet)
            Me.Sheet = sheet
        End Sub

        ''' <summary>
        ''' In this stub all of PageSetup's properties can only be set: the fit, scale, orientation,
        ''' paper size and margins. In Aspose.Cells they can also be read.
        ''' </summary>
        Public WriteOnly Property FitToPagesTall As Integer
            Set(ByVal value As Integer)
                Sheet.PrintSetup.FitHeight = CShort(value)
            End Set
        End Property

        Public WriteOnly Property FitToPagesWide As Integer
            Set(ByVal value As Integer)
                Sheet.PrintSetup.FitWidth = CShort(value)
            End Set
        End Property

        ''' <summary>False scales the print to the FitToPages values.</summary>
        Public WriteOnly Property IsPercentScale As Boolean
            Set(ByVal value As Boolean)
                Sheet.FitToPage = Not value
            End Set
        End Property

        Public WriteOnly Property Orientation As PageOrientationType
            Set(ByVal value As PageOrientationType)
                Sheet.PrintSetup.Landscape = (value = PageOrientationType.Landscape)
            End Set
        End Property

        Public WriteOnly Property PaperSize As PaperSizeType
            Set(ByVal value As PaperSizeType)
                Sheet.PrintSetup.PaperSize = CShort(value)
            End Set
        End Property

        Public WriteOnly Property HeaderMarginInch As Double
            Set(ByVal value As Double)
                Sheet.SetMargin(MarginType.HeaderMargin, value)
            End Set
        End Property

        Public WriteOnly Property FooterMarginInch As Double
            Set(ByVal value As Double)
                Sheet.SetMargin(MarginType.FooterMargin, value)
            End Set
        End Property

        Public WriteOnly Property LeftMarginInch As Double
            Set(ByVal value As Double)
                Sheet.SetMargin(MarginType.LeftMargin, value)
            End Set
        End Property

        Public WriteOnly Property RightMarginInch As Double
            Set(ByVal value As Double)
                Sheet.SetMargin(MarginType.RightMargin, value)
            End Set
        End Property

        Public WriteOnly Property TopMarginInch As Double
            Set(ByVal value As Double)
                Sheet.SetMargin(MarginType.TopMargin, value)
            End Set
        End Property

        Public WriteOnly Property BottomMarginInch As Double
            Set(ByVal value As Double)
                Sheet.SetMargin(MarginType.BottomMargin, value)
            End Set
        End Property

    End Class

    Public Class AutoFilter

        Private ReadOnly Sheet As XSSFSheet

        Friend Sub New(ByVal sheet As XSSFSheet)
            Me.Sheet = sheet
        End Sub

        ''' <summary>Filters the columns from startColumn to endColumn under the header in row.</summary>
        Public Sub SetRange(ByVal row As Integer, ByVal startColumn As Integer, ByVal endColumn As Integer)
            Sheet.SetAutoFilter(New CellRangeAddress(row, row, startColumn, endColumn))
        End Sub

    End Class

End Namespace
