Imports Aspose.Cells
Imports LorroZa.Core.DataTags

''' <summary>
''' Fills an Excel template from two control worksheets, "_data" and "_lists". Any other
''' worksheet is only a target for values and copied rows.
''' </summary>
Public NotInheritable Class GenericExcelReport
	Inherits ReportBase

#Region "Private Constants"

	''' <remarks>
	''' Report generation is driven by two (2) worksheets:
	'''   "_lists" - defines which reports queries are executed and where the results go.
	'''   "_data" - defines the data fields to be fetched and where to put those values.
	''' Any other worksheets will be ignored by this report.
	''' </remarks>

	''' <summary>
	''' Contains the data fields to be retrieved and where the data should go in the template.
	''' </summary>
	''' <remarks>
	''' The '_data' worksheet must have 5 columns (A-E), with headers in the first row with the specified names below.
	''' </remarks>
	Private Const WS_DATA As String = "_data"

	''' <summary>
	''' Contains the report queries to be executed and descriptive information.
	''' </summary>
	''' <remarks>
	''' The '_lists' worksheet must be nine (9) columns (A-I), with headers in the first row with the specified names below.
	''' </remarks>
	Private Const WS_LISTS As String = "_lists"

	''' <remarks>
	''' The names of the columns in the '_data' worksheet.
	''' </remarks>
	Private Enum DataColumn
		''' <summary>
		''' Member order is the column index (List = 0 = A through Value = 4 = E). Reordering
		''' members changes which column is read.
		''' </summary>
		List
		Worksheet
		Cell
		URL
		Value
	End Enum

	''' <remarks>
	''' The names of the columns in the '_list' worksheet.
	''' </remarks>
	Private Enum ListColumn
		''' <summary>
		''' Member order is the column index (Name = 0 = A through InsertMode = 8 = I).
		''' InsertMode is never read here.
		''' </summary>
		Name
		ParentName
		ViewID
		ExtID
		MaxResults
		WorksheetName
		HeaderRange
		ResultRange
		InsertMode
	End Enum

#End Region

	Private ReadOnly Session As DataTagSession

	Private ReadOnly Template As ExcelExporter

	Friend Sub New(report As ReportTemplate)
		MyBase.New(report)

		Session = New DataTagSession(Nothing, Nothing, Nothing, Nothing)
		Session.Register(New ReportTagHandler(report))

		Template = New ExcelExporter
	End Sub

	Public Overrides Function Export() As IO.MemoryStream
		ProcessTemplate()

		Dim fmt = SaveFormat.Xlsx

		' Keeps a macro-enabled template as Xlsm so saving as Xlsx does not drop its macros.
		If Template.Workbook.FileFormat = FileFormatType.Xlsm Then
			fmt = SaveFormat.Xlsm
		End If

		Return Template.ToStream(fmt)
	End Function

	Public Overrides Sub Export(path As String)
		ProcessTemplate()

		Dim fmt = SaveFormat.Xlsx

		' Keeps a macro-enabled template as Xlsm so saving as Xlsx does not drop its macros.
		If Template.Workbook.FileFormat = FileFormatType.Xlsm Then
			fmt = SaveFormat.Xlsm
		End If

		Template.Save(path, fmt)
	End Sub

	Public Overrides Function GetReportMimeType() As String
		Return "application/vnd.ms-excel"
	End Function

	'---------------------------------------------------------------------------
	' Implementation
	'---------------------------------------------------------------------------

	Private Sub ProcessTemplate()

		Dim array = Report.GetContent()

		If array IsNot Nothing Then
			Template.Load(New IO.MemoryStream(array))
		End If

		' Without a "_data" worksheet nothing is processed, and any "_lists" worksheet is left
		' in the output.
		If Template.Worksheets(WS_DATA) IsNot Nothing Then

			Dim ctx = New ReportContext(ContextID)

			'create data template as of root report context
			ProcessData(ctx)

			'load and process "_lists" worksheet
			ProcessLists(ctx)

			'remove worksheets from template workbook
			Template.Worksheets.RemoveAt(WS_DATA)

			'set worksheet activation
			Template.Worksheets.ActiveSheetIndex = 0

			'reset active cell to first cell
			For Each sheet In Template.Worksheets
				sheet.ActiveCell = "A1"
			Next
		End If

	End Sub

	Private Sub ProcessLists(ctx As ReportContext)

		Dim lists = Template.Worksheets(WS_LISTS)

		If lists IsNot Nothing Then

			Dim root = New ReportList(Template)

			Dim items = New Dictionary(Of String, ReportList)

			' Row 0 holds the headers. MaxDataRow is zero-based and is -1 on an empty sheet,
			' so the loop then does nothing.
			For row = 1 To lists.Cells.MaxDataRow

				Dim item = New ReportList(Template)
				item.Name = lists.Cells(row, ListColumn.Name).StringValue

				'the <name> is a required element of each list
				If String.IsNullOrWhiteSpace(item.Name) Then Continue For

				' List names are compared in lower case, so "Orders" and "orders" are the same
				' list.
				item.Name = item.Name.Trim.ToLower

				Dim parent = lists.Cells(row, ListColumn.ParentName).StringValue

				If Not String.IsNullOrWhiteSpace(parent) Then

					parent = parent.Trim.ToLower

					'check for self-reference
					If item.Name.Equals(parent) Then
						Log.WarnFormat("List [{0}]: Parent cannot reference self.", item.Name)
						Continue For
					End If

					'resolve the parent reference
					If Not items.TryGetValue(parent, item.Parent) Then
						Log.WarnFormat("List [{0}]: Parent [{1}] not found.", item.Name, parent)
						Continue For
					End If
				End If

				item.ViewID = lists.Cells(row, ListColumn.ViewID).StringValue

				'the <view_id> is a required element
				If String.IsNullOrWhiteSpace(item.ViewID) Then
					Log.WarnFormat("List [{0}]: View ID not specified.", item.Name)
					Continue For
				End If

				item.ExtID = lists.Cells(row, ListColumn.ExtID).StringValue

				'trim whitespace from <ext_id> if necessary
				If Not String.IsNullOrWhiteSpace(item.ExtID) Then
					item.ExtID = item.ExtID.Trim()
				End If

				If lists.Cells(row, ListColumn.MaxResults).Type = CellValueType.IsNumeric Then
					' A blank or non-numeric cell leaves MaxResults at 0.
					item.MaxResults = lists.Cells(row, ListColumn.MaxResults).IntValue()
				End If

				If item.Parent IsNot Nothing Then

					'use the Parent's target worksheet
					item.Target = item.Parent.Target

				Else
					'get <worksheet_name>
					Dim sheetName = lists.Cells(row, ListColumn.WorksheetName).StringValue

					'the <worksheet_name> is a required element
					If String.IsNullOrWhiteSpace(sheetName) Then
						Log.WarnFormat("List [{0}]: Worksheet not specified.", item.Name)
						Continue For
					End If

					sheetName = sheetName.Trim()

					'lookup the target worksheet
					item.Target = Template.Worksheets(sheetName)

					If item.Target Is Nothing Then
						Log.WarnFormat("List [{0}]: Worksheet [{1}] not found.", item.Name, sheetName)
						Continue For
					End If
				End If

				'get <header_range>
				Dim headerRange = lists.Cells(row, ListColumn.HeaderRange).StringValue

				If Not String.IsNullOrWhiteSpace(headerRange) Then
					Dim headerCells = headerRange.Trim.Split(":"c)

					' A range must be exactly two cell names, e.g. "A2:D4". A single cell or a
					' third part is rejected.
					If headerCells.Length <> 2 Then
						Log.WarnFormat("List [{0}]: Header Range [{1}] is not valid.", item.Name, headerRange)
						Continue For
					End If

					Try
						item.HeaderArea = CreateArea(headerCells(0).Trim, headerCells(1).Trim)
					Catch ex As Exception
						Log.WarnFormat(ex, "List [{0}]: Header Range [{1}] is not valid.", item.Name, headerRange)
						Continue For
					End Try
				End If

				'get <result_range>
				Dim resultRange = lists.Cells(row, ListColumn.ResultRange).StringValue

				'the <result_range> is a required element
				If String.IsNullOrWhiteSpace(resultRange) Then
					Log.WarnFormat("List [{0}]: Result Range not specified.", item.Name)
					Continue For
				End If

				Dim resultCells = resultRange.Trim.Split(":"c)

				If resultCells.Length <> 2 Then
					Log.WarnFormat("List [{0}]: Result Range [{1}] is not valid.", item.Name, resultRange)
					Continue For
				End If

				'parse and validate result range
				Try
					item.ResultArea = CreateArea(resultCells(0).Trim, resultCells(1).Trim)
				Catch ex As Exception
					Log.WarnFormat(ex, "List [{0}]: Result Range [{1}] is not valid.", item.Name, resultRange)
					Continue For
				End Try

				'validate the result range
				If item.HeaderArea IsNot Nothing AndAlso (item.ResultArea.StartRow < item.HeaderArea.Value.StartRow OrElse item.ResultArea.EndRow > item.HeaderArea.Value.EndRow) Then
					Log.WarnFormat("List [{0}]: Result Range [{1}] is not within Header Range [{2}].", item.Name, resultRange, headerRange)
					Continue For
				End If

				Try

					'do pre-exec initialization
					item.Init()
				Catch ex As Exception
					Log.Warn(ex.Message, ex)
					Continue For
				End Try

				'resolve parent/child relationship
				If item.Parent IsNot Nothing Then
					item.Parent.Children.Add(item)
				Else
					root.Children.Add(item)
				End If

				' A duplicate name replaces the earlier entry for later parent lookups. Both
				' lists stay in the tree.
				items(item.Name) = item

			Next

			'process all root lists
			For Each item In root
				' Root lists are visited bottom-most first, so rows inserted for one list do
				' not shift the template rows of lists above it.
				ProcessList(ctx, item)
			Next

			'remove worksheets from template workbook
			Template.Worksheets.RemoveAt(WS_LISTS)
		End If

	End Sub

	Private Function ProcessList(ctx As ReportContext, list As ReportList, Optional offset As Integer = 0) As Integer

		list.PreProcess()

		' With no rows, nothing is inserted, the header is not shown and the offset is
		' returned unchanged.
		Dim rows = list.Execute(ctx)

		If rows.Count > 0 Then

			Dim hdr = list.InsertHeader(offset)

			For Each row In rows

				Dim subctx As ReportContext

				If row.RowID IsNot Nothing Then
					subctx = New ReportContext(row.EntID, row.RowID.Value)
				Else
					subctx = New ReportContext(row.EntID)
				End If

				list.InsertResult(offset)

				' Children receive the running offset and return it advanced by the rows they
				' inserted.
				ProcessData(subctx, list, offset)

				For Each child In list
					offset = ProcessList(subctx, child, offset)
				Next

				'compute offset delta caused by _result_ copy operation in all children
				offset += list.ResultRows

			Next

			If hdr Then
				' The header copy still holds the template result rows, now pushed below every
				' inserted result. They are deleted here.
				list.DeleteResult(offset)

				'offset back by results copy operation
				offset -= list.ResultRows

				'offset forward by header copy operation
				offset += list.HeaderRows
			End If

		End If

		list.PostProcess()

		Return offset
	End Function

	Private Sub ProcessData(ctx As ReportContext, Optional list As ReportList = Nothing, Optional offset As Integer = 0)

		Dim sheet = Template.Worksheets(WS_DATA)

		Dim max = sheet.Cells.MaxDataRow

		For row = 1 To max

			'skip this row if <url> is not set
			Dim url = sheet.Cells(row, DataColumn.URL).StringValue
			If String.IsNullOrWhiteSpace(url) Then Continue For

			'skip this row if <list> is not set, or if it doesn't match the current context
			Dim name = sheet.Cells(row, DataColumn.List).StringValue

			If list IsNot Nothing Then
				If String.IsNullOrWhiteSpace(name) OrElse Not list.Name.Equals(name.Trim.ToLower) Then Continue For
			Else
				If Not String.IsNullOrWhiteSpace(name) Then Continue For
			End If

			'exec the data tag and assign the returned value
			Dim val = Session.GetObject(url, ctx.EntID, ctx.RowID)
			' At root level a Nothing value leaves the "_data" cell as it was. Inside a list
			' it is always written, so the previous row's value does not carry over.
			If val IsNot Nothing OrElse list IsNot Nothing Then
				sheet.Cells(row, DataColumn.Value).PutValue(val)
			End If

		Next

		'apply formulas to template
		Template.Workbook.CalculateFormula()

		'copy data template to all associated worksheets
		UpdateWorksheets(list, offset)

	End Sub

	''' <summary>
	''' Copies values from "_data" to target cells. Rows without a URL are copied too, so
	''' constants and formulas in the Value column are placed as well.
	''' </summary>
	Private Sub UpdateWorksheets(list As ReportList, offset As Integer)

		Dim sheet = Template.Worksheets(WS_DATA)
		Dim max = sheet.Cells.MaxDataRow

		'iterate through all rows
		For row = 1 To max

			Dim target As Worksheet = Nothing

			'get <cell>; skip row if not set
			Dim cell = ConvertRange(sheet.Cells(row, DataColumn.Cell).StringValue)
			If cell Is Nothing Then Continue For

			'get <val>; skip row if not set
			Dim val = sheet.Cells(row, DataColumn.Value).Value
			If val Is Nothing Then Continue For

			'get <list>
			Dim name = sheet.Cells(row, DataColumn.List).StringValue

			If list IsNot Nothing Then

				'means we are running within the context of a report _list_ 
				'so only apply values where <list> is set and matches the 
				'current list, otherwise skip this row
				If String.IsNullOrWhiteSpace(name) OrElse Not list.Name.Equals(name.Trim.ToLower) Then Continue For

				'set the target worksheet and translate the cell
				target = list.Target
				' The cell names a template row and is shifted down by the offset, e.g. "B5"
				' with offset 6 becomes "B11".
				cell = TranslateCell(cell, offset)
			Else

				'if <list> is set then skip this row
				If Not String.IsNullOrWhiteSpace(name) Then Continue For

				'get <worksheet_name>
				Dim sheetName = sheet.Cells(row, DataColumn.Worksheet).StringValue

				'lookup the target worksheet
				target = Template.Worksheets(sheetName)

			End If

			If target IsNot Nothing Then
				target.Cells(cell).PutValue(val)
			End If

		Next

	End Sub

	Private Function ConvertRange(cell As String) As String
		If String.IsNullOrWhiteSpace(cell) Then
			Return Nothing
		End If

		' "#Name" refers to a workbook named range and resolves to its top-left cell. A bare
		' "#" or an unknown name skips the row.
		If Not cell.StartsWith("#") Then
			Return cell
		End If

		Dim nmd = cell.Substring(1)
		If String.IsNullOrWhiteSpace(nmd) Then
			Return Nothing
		End If

		Dim range = Template.Workbook.Worksheets.GetRangeByName(nmd)
		If range Is Nothing Then
			Return Nothing
		End If

		Return CellsHelper.CellIndexToName(range.FirstRow, range.FirstColumn)
	End Function

#Region "Helper Functions"

	''' <summary>
	''' x is the row index and y the column index. The corners may come in any order, e.g.
	''' "D5:B2" gives rows 1-4, columns 1-3. An invalid cell name throws to the caller.
	''' </summary>
	Private Shared Function CreateArea(cell1 As String, cell2 As String) As CellArea
		Dim x1 As Integer, x2 As Integer
		Dim y1 As Integer, y2 As Integer

		'parse input
		CellsHelper.CellNameToIndex(cell1, x1, y1)
		CellsHelper.CellNameToIndex(cell2, x2, y2)

		'ensure x1 is the upper-left of x2
		If x1 > x2 Then
			' XOR swap. It is only reached when x1 > x2, so the values differ.
			x1 = x1 Xor x2
			x2 = x1 Xor x2
			x1 = x1 Xor x2
		End If

		'ensure y1 is the upper-left of y2
		If y1 > y2 Then
			y1 = y1 Xor y2
			y2 = y1 Xor y2
			y1 = y1 Xor y2
		End If

		Return CellArea.CreateCellArea(x1, y1, x2, y2)
	End Function

	Private Shared Function CreateRange(src As Worksheet, area As CellArea, Optional offset As Integer = 0) As Range
		' The offset moves rows only and never columns.
		Return src.Cells.CreateRange(area.StartRow + offset, area.StartColumn, area.EndRow - area.StartRow + 1, area.EndColumn - area.StartColumn + 1)
	End Function

	Private Shared Function Overlaps(area1 As CellArea, area2 As CellArea) As Boolean

		If area1.StartRow > area2.EndRow Then
			Return False
		End If

		If area1.EndRow < area2.StartRow Then
			Return False
		End If

		Return True
	End Function

	Private Shared Function TranslateCell(cell As String, offset As Integer) As String
		Dim x As Integer, y As Integer
		CellsHelper.CellNameToIndex(cell, x, y)
		Return CellsHelper.CellIndexToName(x + offset, y)
	End Function

#End Region

#Region "ReportList Class"

	Private Class ReportList
		Implements IEnumerable(Of ReportList)

		Private Template As ExcelExporter

		Private Source As Worksheet

		Private View As ReportView

		Friend Property Name As String

		Friend Property ViewID As String

		Friend Property ExtID As String

		Friend Property MaxResults As Integer = 0

		Friend Property Target As Worksheet

		Friend Property HeaderArea As CellArea?

		Friend Property ResultArea As CellArea

		Friend ReadOnly Property HeaderRows As Integer
			Get
				If HeaderArea Is Nothing Then Return 0
				Return HeaderArea.Value.EndRow - HeaderArea.Value.StartRow + 1
			End Get
		End Property

		Friend ReadOnly Property ResultRows As Integer
			Get
				' Inclusive count, e.g. rows 4 to 6 give 3.
				Return ResultArea.EndRow - ResultArea.StartRow + 1
			End Get
		End Property

		Friend Property Parent As ReportList

		Friend Property Children As New List(Of ReportList)

		Friend Sub New(template As ExcelExporter)
			Me.Template = template
		End Sub

		Friend Sub Init()
			View = New ReportView(ViewID, ExtID)
		End Sub

		Friend Function Execute(ctx As ReportContext) As List(Of ReportView.Result)

			Return View.Execute(ctx, MaxResults)

		End Function

		Friend Sub PreProcess()
			If Parent Is Nothing Then
				'create a copied result worksheet for this list
				Source = Template.Worksheets(Template.Worksheets.AddCopy(Target.Name))

				'remove all ranges recursively in the copied result worksheet
				DeleteRanges()
			Else
				'child lists get the same result worksheet as their parent
				Source = Parent.Source
			End If
		End Sub

		Friend Sub PostProcess()
			If Parent Is Nothing AndAlso Source IsNot Nothing Then

				'remove the list worksheet since it was only temporary
				Template.Worksheets.RemoveAt(Source.Name)
			End If
		End Sub

		Friend Function InsertHeader(offset As Integer) As Boolean

			If HeaderArea Is Nothing Then Return False

			InsertCopy(HeaderArea.Value, offset)

			Return True
		End Function

		Friend Sub InsertResult(offset As Integer)

			InsertCopy(ResultArea, offset)

		End Sub

		Friend Sub DeleteResult(offset As Integer)

			Delete(ResultArea, offset)

		End Sub

		Private Sub InsertCopy(dst As CellArea, offset As Integer)

			Insert(dst, offset)
			' CellArea is a structure passed ByVal, so Insert shifting its own dst leaves this
			' dst at the template rows for Copy.
			Copy(dst, offset)

		End Sub

		Private Sub Insert(dst As CellArea, offset As Integer)
			dst.StartRow += offset
			dst.EndRow += offset

			Target.Cells.InsertRange(dst, ShiftType.Down)
		End Sub

		Private Sub Copy(dst As CellArea, offset As Integer)
			Dim src = CreateRange(Source, dst)
			Dim rng = CreateRange(Target, dst, offset)
			rng.Copy(src)
		End Sub

		Private Sub Delete(dst As CellArea, Optional offset As Integer = 0)
			dst.StartRow += offset
			dst.EndRow += offset

			'deletes the cell range and shifts other cells up
			Target.Cells.DeleteRange(dst.StartRow, dst.StartColumn, dst.EndRow, dst.EndColumn, ShiftType.Up)
		End Sub

		Private Sub DeleteRanges()

			Dim area = If(HeaderArea IsNot Nothing, HeaderArea.Value, ResultArea)

			'remove the ranges recursively
			For Each item In Me
				' A child whose area lies within this list's area is removed with it.
				Dim childArea = If(item.HeaderArea IsNot Nothing, item.HeaderArea.Value, item.ResultArea)
				If childArea.StartRow >= area.StartRow AndAlso childArea.EndRow <= area.EndRow Then Continue For
				' Other children are deleted first, bottom-up, so earlier deletions do not shift
				' later ranges.
				item.DeleteRanges()
			Next

			'delete this list _header/_result
			If HeaderArea IsNot Nothing Then
				' Only one area is deleted: the header when present, otherwise the result.
				Delete(HeaderArea.Value)
			Else
				Delete(ResultArea)
			End If
		End Sub

		Public Function GetEnumerator() As IEnumerator(Of ReportList) Implements IEnumerable(Of ReportList).GetEnumerator
			' Bottom-most first, in both processing and deletion.
			Return (From item In Children Order By item.ResultArea.StartRow Descending).GetEnumerator()
		End Function

		Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
			Return CType(Me, IEnumerable(Of ReportList)).GetEnumerator()
		End Function

	End Class

#End Region

End Class
