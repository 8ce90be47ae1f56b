' Serves as the base for loaders that each validate and then import one worksheet of a workbook.
' Validate resets the sheet's comments, tab color and row styles, runs the subclass's OnValidate,
' and returns the count of errors recorded through AddError. Each recorded error becomes a note
' and an error style on the offending cell. Subclasses read cells through the Get* helpers, which
' trim text, expand variables via the task's DataCache and report bad values. Values to be written
' back are queued with PutValue and reach the sheet only when PutValues runs.
Imports System.Drawing
Imports System.Linq
Imports Aspose.Cells
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals


Friend MustInherit Class DataLoader
	
	''' <summary>
	''' Bracketed action keywords for subclasses; GetAction can drop selected ones via its ignore
	''' list.
	''' </summary>
	Protected Const ACTION_ADD As String = "[add]"
	Protected Const ACTION_CLEAR As String = "[clear]"
	Protected Const ACTION_DEFAULT As String = "[default]"
	Protected Const ACTION_IGNORE As String = "[ignore]"
	Protected Const ACTION_REMOVE As String = "[remove]"
	Protected Const ACTION_REPLACE As String = "[replace]"
	
	Protected Const ROWS_PER_TX As Int32 = 10
	Protected Const LOG_ELAPSED_MS As Int32 = 1000
	
	Protected ReadOnly Task As DataLoaderTask
	
	Private ReadOnly Worksheet As Worksheet
	
	Private Property NumErrors As Int32
	
	Private ReadOnly CellValues As New List(Of CellValue)()
	
	''' <summary>
	''' Set on the first read of MaxDataColumn and MaxDataRow, so later changes to the sheet's
	''' extent are not seen.
	''' </summary>
	Private MaxColIndex As Int32?
	Private MaxRowIndex As Int32?
	
	Protected ReadOnly Property Cells As Cells
		Get
			Return Me.Worksheet.Cells
		End Get
	End Property
	
	Protected ReadOnly Property MaxDataColumn As Int32
		Get
			If Not Me.MaxColIndex.HasValue Then Me.MaxColIndex = Me.Cells.MaxDataColumn
			Return Me.MaxColIndex.Value
		End Get
	End Property
	
	Protected ReadOnly Property MaxDataRow As Int32
		Get
			If Not Me.MaxRowIndex.HasValue Then Me.MaxRowIndex = Me.Cells.MaxDataRow
			Return Me.MaxRowIndex.Value
		End Get
	End Property
	
	Friend ReadOnly Property TabName As String
		Get
			Return Me.Worksheet.Name
		End Get
	End Property
	
	Protected Sub New(task As DataLoaderTask, worksheet As Worksheet)
		Me.Task = task
		Me.Worksheet = worksheet
	End Sub
	
	''' <summary>
	''' Import data from this tab
	''' </summary>
	Friend Sub Import()
		Task.LogInfo("Importing {0} ...", Me.TabName)
		Try
			OnImport()
		Catch
			' An exception marks the tab with the error color before it is rethrown.
			Me.Worksheet.TabColor = Task.ErrorColor
			Throw
		End Try
	End Sub
	
	Protected MustOverride Sub OnImport()
	
	''' <summary>
	''' Validate this tab
	''' </summary>
	Friend Function Validate() As Int32
		Task.LogInfo("Validating {0} ...", Me.TabName)
		Try
			Me.Worksheet.ClearComments()
			Me.Worksheet.TabColor = Color.Empty
			' Row 0 holds the headers, so only data rows get the default style back, which removes
			' error styling left by an earlier validation.
			For rowIdx As Int32 = 1 To MaxDataRow
				Cells.Rows(rowIdx).ApplyStyle(Task.Workbook.DefaultStyle, Task.StyleFlag)
			Next
			OnValidate()
			If NumErrors > 0 Then
				Task.LogWarn("{0} contains {1} validation error{2}!", Me.TabName, NumErrors, If(NumErrors > 1, "s", String.Empty))
				Me.Worksheet.TabColor = Task.ErrorColor
			End If
		Catch
			Me.Worksheet.TabColor = Task.ErrorColor
			Throw
		End Try
		Return NumErrors
	End Function
	
	Protected MustOverride Sub OnValidate()
	
	Friend Sub AddError(row As Int32, col As Int32, fmt As String, ParamArray args() As Object)
		NumErrors += 1
		Dim cell = Me.Worksheet.Cells.Item(row, col)
		Dim msg As String = String.Format(fmt, args)
		AddComment(row, col, msg)
		cell.SetStyle(Task.ErrorStyle)
	End Sub
	
	Protected Sub AddComment(row As Int32, col As Int32, msg As String)
		' Several errors on one cell accumulate in a single comment, one message per line.
		Dim cmt As Comment = Me.Worksheet.Comments.Item(row, col)
		If cmt Is Nothing Then
			Me.Worksheet.Comments.Add(row, col)
			cmt = Me.Worksheet.Comments.Item(row, col)
			cmt.AutoSize = True
		End If
		If String.IsNullOrWhiteSpace(cmt.Note) Then
			cmt.Note = msg
		Else
			cmt.Note &= vbCrLf & msg
		End If
	End Sub
	
	Protected Function GetAction(row As Int32, col As Int32, ParamArray ignore() As String) As String
		Dim v = GetString(row, col)
		If v Is Nothing Then Return Nothing
		' Matches ignoring case, so with an ignore value of [default] a cell reading [Default]
		' yields Nothing.
		If ignore IsNot Nothing AndAlso ignore.Contains(v, StringComparer.OrdinalIgnoreCase) Then Return Nothing
		Return v
	End Function
	
	Protected Function GetHeader(col As Int32) As String
		Dim v = GetString(0, col)
		' A header starting with ! is treated as absent.
		If v Is Nothing OrElse v.StartsWith("!") Then Return Nothing
		Return v
	End Function
	
	Protected Function GetBoolean(row As Int32, col As Int32) As Boolean
		' Any non-blank text counts as True, even "false" or "0".
		Return (GetString(row, col) IsNot Nothing)
	End Function
	
	''' <summary>
	''' Example: "12" gives 12, while "abc" records an error and, like a blank cell, returns the
	''' passed default.
	''' </summary>
	Protected Function GetInt(row As Int32, col As Int32, Optional value As Int32? = Nothing) As Int32?
		Dim s = GetString(row, col)
		If s IsNot Nothing Then
			Dim result As Int32 = 0
			If Int32.TryParse(s, result) Then
				value = result
			Else
				AddError(row, col, "Not a valid integer!")
			End If
		End If
		Return value
	End Function
	
	Protected Function GetString(row As Int32, col As Int32, Optional replaceVars As Boolean = True) As String
		' Cell text is trimmed, and callers treat Nothing as an empty cell; variable expansion
		' errors are recorded against this cell.
		Dim v = Cells(row, col).StringValue.TrimOrNull()
		If replaceVars Then Return Task.Cache.ReplaceVariables(v, Me, row, col)
		Return v
	End Function
	
	Protected Function GetString(row As Int32, col As Int32, name As String, Optional maxLength As Int32? = Nothing, Optional required As Boolean = False) As String
		Dim v = GetString(row, col)
		If v IsNot Nothing Then
			' A value that is too long is still returned after the error is recorded.
			If maxLength.HasValue AndAlso v.Length > maxLength.Value Then
				AddError(row, col, "{0} has more than {1} characters!", name, maxLength.Value)
			End If
		ElseIf required Then
			AddError(row, col, "{0} is required!", name)
		Else
			v = Nothing
		End If
		Return v
	End Function
	
	Protected Function GetCustomID(row As Int32, col As Int32, Optional required As Boolean = False) As String
		' Custom IDs are limited to 50 characters; an overlong value that also breaks the pattern
		' gets two errors.
		Dim v = GetString(row, col, "Custom ID", 50, required)
		If v IsNot Nothing AndAlso Not Pattern.CustomID.IsMatch(v) Then
			AddError(row, col, "Invalid Custom ID!")
		End If
		Return v
	End Function
	
	Protected Function GetDatabaseName(row As Int32, col As Int32, name As String, Optional maxLength As Int32? = Nothing, Optional required As Boolean = False) As String
		Dim v = GetString(row, col, name, maxLength, required)
		If v IsNot Nothing AndAlso Not Pattern.SQLObjectName.IsMatch(v) Then
			AddError(row, col, "Invalid SQL object name!")
		End If
		Return v
	End Function
	
	Protected Sub PutValue(row As Int32, col As Int32, value As Object)
		' PutValues applies the queued writes in order, so a later value for the same cell wins.
		CellValues.Add(New CellValue(row, col, value))
	End Sub
	
	Protected Sub PutValues()
		For Each cv In CellValues
			Cells(cv.Row, cv.Col).PutValue(cv.Value)
		Next
		CellValues.Clear()
	End Sub
	
	Private Class CellValue
		
		Friend Row As Int32
		Friend Col As Int32
		Friend Value As Object
		
		Friend Sub New(row As Int32, col As Int32, value As Object)
			Me.Row = row
			Me.Col = col
			Me.Value = value
		End Sub
	End Class
End Class
