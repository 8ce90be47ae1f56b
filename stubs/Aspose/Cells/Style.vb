' Stand-in for Aspose.Cells (a paid library, not to be had here): cell styles and fonts. A Style starts
' from an NPOI cell style (or the workbook's default) and holds the changes made to it; applying it
' makes (once per distinct result) the NPOI cell style and font that the cells then share.
Imports System.Drawing
Imports System.Text
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Aspose.Cells

    ''' <summary>
    ''' Style keeps each change as a nullable field, so anything left unset stays Nothing and the
    ''' starting style's value shows through. ToCellStyle turns these changes into an NPOI style. It
    ''' builds a text key from the start and origin style indexes and the changes, and returns the
    ''' workbook's StyleCache entry when the key matches. Otherwise it clones the start and applies
    ''' shading, number format, wrapping, alignment, a font from Font.ToFont (cached the same way in
    ''' FontCache) and borders. BackgroundType has only Solid here, while Aspose.Cells defines
    ''' further patterns.
    ''' </summary>
    Public Enum BackgroundType
        Solid
    End Enum

    ''' <summary>
    ''' Only Right and Top exist here, while Aspose.Cells also defines Left, Center, Bottom and
    ''' other alignments.
    ''' </summary>
    Public Enum TextAlignmentType
        Right
        Top
    End Enum

    Public Enum BorderType
        TopBorder
        BottomBorder
        LeftBorder
        RightBorder
    End Enum

    ''' <summary>
    ''' Only None and Thin exist here, while Aspose.Cells also defines other line styles such as
    ''' Medium, Thick and Dashed.
    ''' </summary>
    Public Enum CellBorderType
        None
        Thin
    End Enum

    ''' <summary>Which parts of a style ApplyStyle sets; the others are kept from each cell's own style.</summary>
    Public Class StyleFlag
        Public Property All As Boolean
        Public Property CellShading As Boolean
        Public Property FontColor As Boolean
    End Class

    Public Class Style

        Friend ReadOnly Workbook As Workbook
        Friend Base As ICellStyle

        Private _foreground As Color?
        Private _pattern As BackgroundType?
        Private _number As Integer?
        Private _wrapped As Boolean?
        Private _vertical As TextAlignmentType?
        Private _horizontal As TextAlignmentType?

        Public ReadOnly Property Font As Font
        Public ReadOnly Property Borders As BorderCollection

        Friend Sub New(ByVal workbook As Workbook, ByVal base As ICellStyle)
            Me.Workbook = workbook
            Me.Base = base
            Font = New Font()
            Borders = New BorderCollection()
        End Sub

        Private ReadOnly Property Origin As XSSFCellStyle
            Get
                Return DirectCast(If(Base, Workbook.Book.GetCellStyleAt(0)), XSSFCellStyle)
            End Get
        End Property

        Public Property ForegroundColor As Color
            Get
                If _foreground.HasValue Then Return _foreground.Value
                Return FromXssf(Origin.FillForegroundXSSFColor)
            End Get
            Set(ByVal value As Color)
                _foreground = value
            End Set
        End Property

        ''' <summary>
        ''' In this stub, Pattern and the number, wrap and alignment properties below can only be
        ''' set, while in Aspose.Cells they can also be read.
        ''' </summary>
        Public WriteOnly Property Pattern As BackgroundType
            Set(ByVal value As BackgroundType)
                _pattern = value
            End Set
        End Property

        ''' <summary>One of Excel's built-in number formats, by its index (14 is a short date).</summary>
        Public WriteOnly Property Number As Integer
            Set(ByVal value As Integer)
                _number = value
            End Set
        End Property

        Public WriteOnly Property IsTextWrapped As Boolean
            Set(ByVal value As Boolean)
                _wrapped = value
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As TextAlignmentType
            Set(ByVal value As TextAlignmentType)
                _vertical = value
            End Set
        End Property

        Public WriteOnly Property HorizontalAlignment As TextAlignmentType
            Set(ByVal value As TextAlignmentType)
                _horizontal = value
            End Set
        End Property

        ''' <summary>Takes the other style's starting point and changes.</summary>
        Public Sub Copy(ByVal source As Style)
            Base = source.Base
            _foreground = source._foreground
            _pattern = source._pattern
            _number = source._number
            _wrapped = source._wrapped
            _vertical = source._vertical
            _horizontal = source._horizontal
            Font.CopyFrom(source.Font)
            Borders.CopyFrom(source.Borders)
        End Sub

        ''' <summary>
        ''' The NPOI style a cell gets when this style is applied over its current one: the whole
        ''' style without a flag (or with All), else only the flagged parts.
        ''' </summary>
        Friend Function ToCellStyle(ByVal current As ICellStyle, ByVal flag As StyleFlag) As ICellStyle
            Dim whole = flag Is Nothing OrElse flag.All
            Dim start = If(whole, Origin, DirectCast(current, XSSFCellStyle))
            Dim key = New StringBuilder()
            key.Append(start.Index).Append("|"c).Append(Origin.Index).Append("|"c)
            If whole Then
                key.Append(_foreground).Append("|"c).Append(_pattern).Append("|"c).Append(_number).Append("|"c).Append(_wrapped).Append("|"c) _
                   .Append(_vertical).Append("|"c).Append(_horizontal).Append("|"c).Append(Font.Key).Append("|"c).Append(Borders.Key)
            Else
                If flag.CellShading Then key.Append("shading:").Append(_foreground).Append("|"c).Append(_pattern).Append("|"c)
                If flag.FontColor Then key.Append("font:").Append(Font.ColorKey)
            End If

            Dim result As ICellStyle = Nothing
            If Workbook.StyleCache.TryGetValue(key.ToString(), result) Then Return result

            Dim made = DirectCast(Workbook.Book.CreateCellStyle(), XSSFCellStyle)
            made.CloneStyleFrom(start)
            If whole Then
                ApplyShading(made)
                If _number.HasValue Then made.DataFormat = CShort(_number.Value)
                If _wrapped.HasValue Then made.WrapText = _wrapped.Value
                If _vertical = TextAlignmentType.Top Then made.VerticalAlignment = NPOI.SS.UserModel.VerticalAlignment.Top
                If _horizontal = TextAlignmentType.Right Then made.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Right
                If Font.Changed Then made.SetFont(Font.ToFont(Workbook, start.GetFont(), all:=True))
                Borders.ApplyTo(made)
            Else
                If flag.CellShading Then
                    ' Shading comes from this style: its own changes, else what it started from.
                    made.FillPattern = Origin.FillPattern
                    made.SetFillForegroundColor(Origin.FillForegroundXSSFColor)
                    ApplyShading(made)
                End If
                If flag.FontColor Then
                    Dim color = If(Font.ColorChange, FromXssf(Origin.GetFont().GetXSSFColor()))
                    made.SetFont(Font.ToFont(Workbook, start.GetFont(), all:=False, color:=color))
                End If
            End If
            Workbook.StyleCache(key.ToString()) = made
            Return made
        End Function

        ''' <summary>A solid fill is white unless a colour is given.</summary>
        Private Sub ApplyShading(ByVal made As XSSFCellStyle)
            If _pattern.HasValue Then
                made.FillPattern = FillPattern.SolidForeground
                If made.FillForegroundXSSFColor Is Nothing Then made.SetFillForegroundColor(ToXssf(Color.White))
            End If
            If _foreground.HasValue Then made.SetFillForegroundColor(ToXssf(_foreground.Value))
        End Sub

        ''' <summary>Color.Empty stands for no colour (Nothing).</summary>
        Friend Shared Function ToXssf(ByVal color As Color) As XSSFColor
            If color.IsEmpty Then Return Nothing
            Return New XSSFColor(New Byte() {255, color.R, color.G, color.B})
        End Function

        Friend Shared Function FromXssf(ByVal xssf As XSSFColor) As Color
            If xssf Is Nothing Then Return Color.Empty
            Dim rgb = xssf.RGB
            If rgb Is Nothing Then Return Color.Empty
            Return Color.FromArgb(rgb(0), rgb(1), rgb(2))
        End Function

    End Class

    ''' <summary>
    ''' The font of a Style (its changes, applied with the style), or of some characters of a
    ''' cell's text (applied to them at once).
    ''' </summary>
    Public Class Font

        Private _color As Color?
        Private _size As Double?
        Private _bold As Boolean?
        Private _italic As Boolean?
        Private ReadOnly OnChange As Action(Of Font)

        Friend Sub New(Optional ByVal onChange As Action(Of Font) = Nothing)
            Me.OnChange = onChange
        End Sub

        ''' <summary>
        ''' In this stub, the colour, size, bold and italic setters are write-only, while in
        ''' Aspose.Cells these can also be read back.
        ''' </summary>
        Public WriteOnly Property Color As Color
            Set(ByVal value As Color)
                _color = value
                Notify()
            End Set
        End Property

        Public WriteOnly Property Size As Double
            Set(ByVal value As Double)
                _size = value
                Notify()
            End Set
        End Property

        Public WriteOnly Property IsBold As Boolean
            Set(ByVal value As Boolean)
                _bold = value
                Notify()
            End Set
        End Property

        Public WriteOnly Property IsItalic As Boolean
            Set(ByVal value As Boolean)
                _italic = value
                Notify()
            End Set
        End Property

        Private Sub Notify()
            If OnChange IsNot Nothing Then OnChange(Me)
        End Sub

        Friend ReadOnly Property Changed As Boolean
            Get
                Return _color.HasValue OrElse _size.HasValue OrElse _bold.HasValue OrElse _italic.HasValue
            End Get
        End Property

        Friend ReadOnly Property ColorChange As Color?
            Get
                Return _color
            End Get
        End Property

        Friend ReadOnly Property Key As String
            Get
                Return String.Join(",", _color, _size, _bold, _italic)
            End Get
        End Property

        Friend ReadOnly Property ColorKey As String
            Get
                Return String.Concat(_color)
            End Get
        End Property

        Friend Sub CopyFrom(ByVal source As Font)
            _color = source._color
            _size = source._size
            _bold = source._bold
            _italic = source._italic
        End Sub

        ''' <summary>
        ''' The workbook font that is the start font with this font's changes (all of them, or only
        ''' the given colour), made once per distinct result.
        ''' </summary>
        Friend Function ToFont(ByVal workbook As Workbook, ByVal start As XSSFFont, ByVal all As Boolean, Optional ByVal color As Color? = Nothing) As IFont
            If all Then color = _color
            Dim size = If(all, _size, Nothing)
            Dim bold = If(all, _bold, Nothing)
            Dim italic = If(all, _italic, Nothing)
            Dim key = String.Join(",", start.Index, color, size, bold, italic)
            Dim result As IFont = Nothing
            If workbook.FontCache.TryGetValue(key, result) Then Return result

            Dim made = DirectCast(workbook.Book.CreateFont(), XSSFFont)
            made.FontName = start.FontName
            made.FontHeight = start.FontHeight
            made.IsBold = start.IsBold
            made.IsItalic = start.IsItalic
            made.IsStrikeout = start.IsStrikeout
            made.Underline = start.Underline
            made.TypeOffset = start.TypeOffset
            made.Family = start.Family
            made.SetColor(start.GetXSSFColor())
            If color.HasValue Then made.SetColor(Style.ToXssf(color.Value))
            If size.HasValue Then made.FontHeightInPoints = size.Value
            If bold.HasValue Then made.IsBold = bold.Value
            If italic.HasValue Then made.IsItalic = italic.Value
            workbook.FontCache(key) = made
            Return made
        End Function

    End Class

    Public Class BorderCollection

        Private ReadOnly Items As New Dictionary(Of BorderType, Border)

        Default Public ReadOnly Property Item(ByVal type As BorderType) As Border
            Get
                Dim b As Border = Nothing
                If Not Items.TryGetValue(type, b) Then
                    b = New Border()
                    Items(type) = b
                End If
                Return b
            End Get
        End Property

        Friend ReadOnly Property Key As String
            Get
                Return String.Join(";", From p In Items Order By p.Key Select $"{p.Key}={p.Value.LineStyleChange},{p.Value.ColorChange}")
            End Get
        End Property

        Friend Sub CopyFrom(ByVal source As BorderCollection)
            Items.Clear()
            For Each p In source.Items
                Item(p.Key).CopyFrom(p.Value)
            Next
        End Sub

        Friend Sub ApplyTo(ByVal made As XSSFCellStyle)
            For Each p In Items
                Dim side = CType(p.Key, BorderType)
                Dim b = p.Value
                If b.LineStyleChange.HasValue Then
                    Dim line = If(b.LineStyleChange.Value = CellBorderType.Thin, BorderStyle.Thin, BorderStyle.None)
                    Select Case side
                        Case BorderType.TopBorder : made.BorderTop = line
                        Case BorderType.BottomBorder : made.BorderBottom = line
                        Case BorderType.LeftBorder : made.BorderLeft = line
                        Case BorderType.RightBorder : made.BorderRight = line
                    End Select
                End If
                If b.ColorChange.HasValue Then
                    Dim color = Style.ToXssf(b.ColorChange.Value)
                    Select Case side
                        Case BorderType.TopBorder : made.SetTopBorderColor(color)
                        Case BorderType.BottomBorder : made.SetBottomBorderColor(color)
                        Case BorderType.LeftBorder : made.SetLeftBorderColor(color)
                        Case BorderType.RightBorder : made.SetRightBorderColor(color)
                    End Select
                End If
            Next
        End Sub

    End Class

    Public Class Border

        Friend LineStyleChange As CellBorderType?
        Friend ColorChange As Color?

        ''' <summary>
        ''' In this stub, a Border's LineStyle and Color can only be set, while Aspose.Cells lets
        ''' both be read.
        ''' </summary>
        Public WriteOnly Property LineStyle As CellBorderType
            Set(ByVal value As CellBorderType)
                LineStyleChange = value
            End Set
        End Property

        Public WriteOnly Property Color As Color
            Set(ByVal value As Color)
                ColorChange = value
            End Set
        End Property

        Friend Sub CopyFrom(ByVal source As Border)
            LineStyleChange = source.LineStyleChange
            ColorChange = source.ColorChange
        End Sub

    End Class

End Namespace
