' Base for loaders that each validate and import one worksheet of an Aspose.Cells workbook.
' Validate clears the sheet's earlier comments, tab color and row styles, runs the subclass's
' _Validate and returns the error count; Import runs _Import. Subclasses read cells through the
' Get* helpers, which trim text, expand variables through the task's DataCache and record problems
' with AddError as cell comments plus an error style. Writes can be queued with PutValue and
' applied together by PutValues. If either phase throws, the tab gets the task's error color.
Imports Aspose.Cells
Imports Sydatra.Core.Internals

Namespace Services.DataLoader

Friend MustInherit Class DataLoaderBase

   ''' <summary>
   ''' Bracketed keywords a subclass can read from an action cell through GetAction.
   ''' </summary>
   Protected Const ACTION_ADD As String = "[add]"
   Protected Const ACTION_CLEAR As String = "[clear]"
   Protected Const ACTION_DEFAULT As String = "[default]"
   Protected Const ACTION_IGNORE As String = "[ignore]"
   Protected Const ACTION_REMOVE As String = "[remove]"
   Protected Const ACTION_REPLACE As String = "[replace]"

   Protected Const ROWS_PER_TX As Integer = 10
   Protected Const LOG_ELAPSED_MS As Integer = 1000

   ''' <summary>
   ''' Only ever incremented, by AddError, so Validate's returned count includes errors from any
   ''' earlier call on the same instance.
   ''' </summary>
   Private Property NumErrors As Integer

   Protected ReadOnly Task As DataLoaderTask
   Private ReadOnly Worksheet As Worksheet

   Protected ReadOnly Property Cells() As Cells
      Get
         Return Worksheet.Cells
      End Get
   End Property

   ''' <summary>
   ''' Read from the sheet on first access and then cached, so cells written later by PutValues do
   ''' not change MaxDataColumn or MaxDataRow.
   ''' </summary>
   Private MaxColIndex As Integer?
   Protected ReadOnly Property MaxDataColumn As Integer
      Get
         If Not MaxColIndex.HasValue Then
            MaxColIndex = Cells.MaxDataColumn
         End If
         Return MaxColIndex.Value
      End Get
   End Property

   Private MaxRowIndex As Integer?
   Protected ReadOnly Property MaxDataRow() As Integer
      Get
         If Not MaxRowIndex.HasValue Then
            MaxRowIndex = Cells.MaxDataRow
         End If
         Return MaxRowIndex.Value
      End Get
   End Property

   Friend ReadOnly Property TabName() As String
      Get
         Return Worksheet.Name
      End Get
   End Property

   Protected Sub New(task As DataLoaderTask, worksheet As Worksheet)
      Me.Task = task
      Me.Worksheet = worksheet
   End Sub

#Region " Import Methods "

   ''' <summary>
   ''' Colors the tab with the error color before rethrowing, so the workbook shows which sheet
   ''' failed; the bare Throw keeps the original stack trace.
   ''' </summary>
   Friend Sub Import()

      Task.LogInfo("Importing {0} ...", TabName)

      Try

         _Import()

      Catch

         Worksheet.TabColor = Task.ErrorColor
         Throw

      End Try

   End Sub

   Protected MustOverride Sub _Import()

#End Region

#Region " Validation Methods "

   Friend Function Validate() As Integer

      Task.LogInfo("Validating {0} ...", TabName)

      Try

         ' Clear comments
         Worksheet.ClearComments()

         ' Clear background color
         Worksheet.TabColor = System.Drawing.Color.Empty

         ' Clear flags
         For row = 1 To MaxDataRow
            ' Starts at row 1 so the header row keeps its styling; resetting to the default style
            ' removes the error style from a previous validation.
            Cells.Rows(row).ApplyStyle(Task.Workbook.DefaultStyle, Task.StyleFlag)
         Next

         ' Validate data
         _Validate()

         ' Report status
         If NumErrors > 0 Then
            ' For example, 1 error reads "error" and 3 read "errors".
            Task.LogWarn("{0} contains {1} validation error{2}!", _
                         TabName, NumErrors, If(NumErrors > 1, "s", String.Empty))
            Worksheet.TabColor = Task.ErrorColor
         End If

      Catch

         Worksheet.TabColor = Task.ErrorColor
         Throw

      End Try

      Return NumErrors

   End Function

   Protected MustOverride Sub _Validate()

   ''' <summary>
   ''' Each call counts one error, appends the formatted message to the cell's comment and gives the
   ''' cell the task's error style; fmt goes through String.Format, so literal braces must be
   ''' doubled.
   ''' </summary>
   Friend Sub AddError(row As Integer, col As Integer, ByVal fmt As String, ParamArray args() As Object)

      NumErrors += 1

      Dim cell = Worksheet.Cells.Item(row, col)

      Dim msg = String.Format(fmt, args)
      AddComment(row, col, msg)

      cell.SetStyle(Task.ErrorStyle)

   End Sub

   ''' <summary>
   ''' Creates the comment on first use with AutoSize on; later messages for the same cell are
   ''' appended on new lines instead of replacing earlier ones.
   ''' </summary>
   Protected Sub AddComment(row As Integer, col As Integer, msg As String)

      Dim c = Worksheet.Comments.Item(row, col)

      If c Is Nothing Then
         Worksheet.Comments.Add(row, col)
         c = Worksheet.Comments.Item(row, col)
         c.AutoSize = True
      End If

      If String.IsNullOrWhiteSpace(c.Note) Then
         c.Note = msg
      Else
         c.Note &= vbCrLf & msg
      End If

   End Sub

#End Region

#Region " Cell Value Methods "

   ''' <summary>
   ''' Returns the cell text unless it matches one of the ignore values, ignoring case; for example,
   ''' GetAction(r, c, ACTION_IGNORE) on a cell holding [IGNORE] returns Nothing.
   ''' </summary>
   Protected Function GetAction(row As Integer, col As Integer, ParamArray ignore() As String) As String

      Dim action = GetString(row, col, True)

      If action Is Nothing Then
         Return Nothing
      End If

      If ignore IsNot Nothing AndAlso ignore.Contains(action, StringComparer.OrdinalIgnoreCase) Then
         Return Nothing
      End If

      Return action

   End Function

   ''' <summary>
   ''' Reads row 0; a blank header or one starting with ! yields Nothing, so such a column reads as
   ''' having no header.
   ''' </summary>
   Protected Function GetHeader(col As Integer) As String

      Dim header = GetString(0, col, True)

      If header Is Nothing OrElse header.StartsWith("!") Then
         Return Nothing
      End If

      Return header

   End Function

   ''' <summary>
   ''' Any non-blank text counts as True, including "false" or "0"; only an empty or whitespace cell
   ''' is False.
   ''' </summary>
   Protected Function GetBoolean(row As Integer, col As Integer) As Boolean
      Return GetString(row, col, True) IsNot Nothing
   End Function

   ''' <summary>
   ''' A blank cell returns the given default; "12" returns 12, while "abc" records an error and
   ''' also returns the default.
   ''' </summary>
   Protected Function GetInt(row As Integer, col As Integer, Optional value As Integer? = Nothing) As Integer?

      Dim text = GetString(row, col, True)

      If text IsNot Nothing Then
         Dim i As Integer = 0
         If Integer.TryParse(text, i) Then
            value = i
         Else
            AddError(row, col, "Not a valid integer!")
         End If
      End If

      Return value

   End Function

   ''' <summary>
   ''' Whitespace-only cells become Nothing before variable expansion, so callers test for Nothing
   ''' rather than for empty strings.
   ''' </summary>
   Protected Function GetString(row As Integer, col As Integer, Optional replaceVars As Boolean = True) As String

      Dim text = Cells(row, col).StringValue

      If text IsNot Nothing Then
         text = text.Trim()
         If text.Length = 0 Then
            Return Nothing
         End If
      End If

      If replaceVars Then
         text = Task.Cache.ReplaceVariables(text, Me, row, col)
      End If

      Return text

   End Function

   ''' <summary>
   ''' Text longer than maxLength is reported but still returned; a blank required cell is reported
   ''' and returns Nothing.
   ''' </summary>
   Protected Function GetString(row As Integer, col As Integer, name As String, Optional maxLength As Integer? = Nothing, Optional required As Boolean = False) As String

      Dim text = GetString(row, col, True)

      If text IsNot Nothing Then
         If maxLength.HasValue AndAlso text.Length > maxLength.Value Then
            AddError(row, col, "{0} has more than {1} characters!", name, maxLength.Value)
         End If
      ElseIf required Then
         AddError(row, col, "{0} is required!", name)
      Else
         text = Nothing
      End If

      Return text

   End Function

   ''' <summary>
   ''' Custom IDs are limited to 50 characters and must also match Pattern.CustomID; either failure
   ''' is reported, but the text is still returned.
   ''' </summary>
   Protected Function GetCustomID(row As Integer, col As Integer, Optional required As Boolean = False) As String

      Dim customID = GetString(row, col, "Custom ID", 50, required)

      If customID IsNot Nothing AndAlso Not Pattern.CustomID.IsMatch(customID) Then
         AddError(row, col, "Invalid Custom ID!")
      End If

      Return customID

   End Function

   Protected Function GetDatabaseName(row As Integer, col As Integer, name As String, Optional maxLength As Integer? = Nothing, Optional required As Boolean = False) As String

      Dim dbName = GetString(row, col, name, maxLength, required)

      If dbName IsNot Nothing AndAlso Not Pattern.SQLObjectName.IsMatch(dbName) Then
         AddError(row, col, "Invalid SQL object name!")
      End If

      Return dbName

   End Function

#End Region

   Private Class CellValue

      Friend Sub New(row As Integer, col As Integer, value As Object)
         Me.Row = row
         Me.Col = col
         Me.Value = value
      End Sub

      Friend Row As Integer
      Friend Col As Integer
      Friend Value As Object

   End Class

   ''' <summary>
   ''' Pending writes queued by PutValue; until PutValues runs, Cells still returns the sheet's
   ''' earlier values, so reads during a pass are unaffected by that pass's writes.
   ''' </summary>
   Private CellValues As New List(Of CellValue)

   Protected Sub PutValue(row As Integer, col As Integer, value As Object)
      CellValues.Add(New CellValue(row, col, value))
   End Sub

   ''' <summary>
   ''' Applies queued writes in order, so a later value for the same cell overwrites an earlier one,
   ''' then empties the queue.
   ''' </summary>
   Protected Sub PutValues()
      For Each cv In CellValues
         Cells(cv.Row, cv.Col).PutValue(cv.Value)
      Next
      CellValues.Clear()
   End Sub

End Class

End Namespace
