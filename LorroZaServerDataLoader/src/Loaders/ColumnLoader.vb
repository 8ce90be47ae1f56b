Imports Sydatra.Data
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Extensions.Cache

Namespace Loaders

   ''' <summary>
   ''' Loads extension columns. Each row names its extension and its own Custom ID; Custom IDs and
   ''' database column names are unique only within one extension.
   ''' </summary>
   Friend NotInheritable Class ColumnLoader
      Inherits DataLoader

      ''' <summary>
      ''' The members take the integers 0 to 14 in order and are passed as the column argument to
      ''' the cell readers, so each name stands for a fixed cell position. Reordering or inserting
      ''' members shifts which cell every field reads.
      ''' </summary>
      Private Enum Column As Integer
         ExtensionCID
         CustomID
         DatabaseName
         Name
         Description
         [Type]
         Scale
         ListCID
         Format
         Min
         Max
         IsReadOnly
         Label
         Icon
         Tooltip
      End Enum

      ''' <summary>
      ''' The Type cell, in any case, and the column type it names.
      ''' </summary>
      Private Shared ReadOnly ColumnTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
         {"date", "datetime"},
         {"decimal", "decimal"},
         {"int32", "int32"},
         {"int64", "int64"},
         {"string", "string"},
         {"bool", "boolean"},
         {"multi", "multi"},
         {"single", "single"},
         {"entity", "entity"},
         {"user", "user"}
      }

      ''' <summary>
      ''' Counts only the rows that were actually imported, across all batches. It drives the
      ''' progress messages and decides whether the table cache is cleared.
      ''' </summary>
      Private RowCount As Integer

      Friend Sub New(task As DataLoaderTask, worksheet As Aspose.Cells.Worksheet)
         MyBase.New(task, worksheet)
      End Sub

      ''' <summary>
      ''' Rows 1 to MaxDataRow are split into batches of ROWS_PER_TX, each in its own DataSession.
      ''' With a batch size of 100 and 250 rows, the batches are 1-100, 101-200 and 201-250. The one
      ''' stopwatch spans all batches, so progress is logged by elapsed time rather than by batch.
      ''' </summary>
      Protected Overrides Sub OnImport()
         Dim sw = Stopwatch.StartNew()
         For i As Integer = 1 To Me.MaxDataRow Step ROWS_PER_TX
            Dim row2 = Math.Min(Me.MaxDataRow, i + ROWS_PER_TX - 1)
            Using ds = New DataSession()
               Me.ImportRows(i, row2, sw)
            End Using
         Next

         ' The cache is cleared only when some column was added or changed.
         If Me.RowCount > 0 Then
            TableCache.Instance.Clear()
            Me.Task.LogInfo("Processed {0} Extension Columns.", RowCount)
         End If
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i = row1 To row2
            Me.ImportRow(i)
            ' The restart makes the next message wait a full LOG_ELAPSED_MS again, so at most one
            ' progress line is written per interval.
            If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
               Me.Task.LogInfo("Processed {0} Extension Columns ...", RowCount)
               sw.Restart()
            End If
         Next
      End Sub

      ''' <summary>
      ''' Rows without an extension or column Custom ID are skipped silently and not counted, the
      ''' same rule ValidateRow uses.
      ''' </summary>
      Private Sub ImportRow(row As Integer)
         Dim extId = Me.GetCustomID(row, Column.ExtensionCID, False)
         If extId Is Nothing Then Return
         Dim colId = Me.GetCustomID(row, Column.CustomID, False)
         If colId Is Nothing Then Return

         Dim name = Me.GetString(row, Column.Name, True)
         Dim description = Me.GetString(row, Column.Description, True)

         ' Validation made sure the extension exists, stored or loaded from its sheet before.
         Dim ext = Me.Task.Cache.LoadExtension(extId)
         ' Nothing means the extension has no column with this Custom ID yet, so a new column is
         ' built from the mapped type.
         Dim col = Me.Task.Cache.LoadColumn(extId, colId)
         If col Is Nothing Then
            ' The type is read only for a new column: validation refuses a changed one.
            col = ExtensionColumnType.Load(ColumnTypes(Me.GetString(row, Column.Type, True))).CreateColumn(name, description)
            ' The new column is stored only through the extension, when it is persisted below.
            ext.Columns.Add(col)
         Else
            col.Name = name
            col.Description = description
         End If
         ' Custom ID, database name, read-only flag and tooltip are written for new and existing
         ' columns alike.
         col.SetCustomId(colId, False)
         col.SetColumnName(Me.GetString(row, Column.DatabaseName, True))
         col.IsReadOnly = Me.GetBoolean(row, Column.IsReadOnly)
         col.Tooltip = Me.GetString(row, Column.Tooltip, True)

         ' The class name chooses which cast is made and which extra cells apply. A class not
         ' listed here keeps only the common properties set above. ValidateProperties checks the
         ' same cells for the same classes.
         Select Case col.ColumnClass
            Case "BooleanColumn"
               Dim col2 = DirectCast(col, BooleanColumn)
               col2.Label = Me.GetString(row, Column.Label, True)
               col2.Icon = Me.GetString(row, Column.Icon, True)
            Case "DateTimeColumn", "Int32Column", "Int64Column"
               ImportConstraints(row, col)
               DirectCast(col, IFormattable).Format = Me.GetString(row, Column.Format, True)
            Case "DecimalColumn"
               ImportConstraints(row, col)
               DirectCast(col, IFormattable).Format = Me.GetString(row, Column.Format, True)
               ' Decimal columns have a fixed size of 28; the sheet gives the scale.
               DirectCast(col, DecimalColumn).SetSizeAndScale(DecimalColumn.DEFAULT_SIZE, Me.GetInt(row, Column.Scale).Value)
            Case "StringColumn"
               ImportConstraints(row, col)
            Case "MultiSelectListColumn", "SingleSelectListColumn"
               ' A column keeps the selection list it has; the sheet's list is set only when none is.
               Dim col2 = DirectCast(col, ListColumn)
               If col2.SelectionList Is Nothing Then col2.SetList(Me.Task.Cache.LoadList(Me.GetString(row, Column.ListCID, True)))
         End Select
         ' The extension is persisted once per row, carrying a newly added column with it.
         ext.Persist()

         Me.RowCount += 1
      End Sub

      ''' <summary>
      ''' The returned status is ignored here. ValidateConstraints already checked the same Min and
      ''' Max cells.
      ''' </summary>
      Private Sub ImportConstraints(row As Integer, col As ExtensionColumn)
         DirectCast(col, IConstrainable).SetConstraints(Me.GetString(row, Column.Min, True), Me.GetString(row, Column.Max, True))
      End Sub

      ''' <summary>
      ''' Unlike import, all rows share one session. They are checked in sheet order, because cache
      ''' entries added by earlier rows turn later repeats into errors.
      ''' </summary>
      Protected Overrides Sub OnValidate()
         Using ds = New DataSession()
            For row As Integer = 1 To Me.MaxDataRow
               Me.ValidateRow(row)
            Next
         End Using
      End Sub

      Private Sub ValidateRow(row As Integer)
         Dim extId = Me.GetCustomID(row, Column.ExtensionCID, False)
         If extId Is Nothing Then Return
         Dim colId = Me.GetCustomID(row, Column.CustomID, False)
         If colId Is Nothing Then Return

         ' These calls run for their length and required checks. The values themselves are not
         ' kept.
         Me.GetString(row, Column.Name, "Name", 50, True)
         Me.GetString(row, Column.Description, "Description", 1000, False)
         Dim databaseName = Me.GetDatabaseName(row, Column.DatabaseName, "Database Column Name", 100, False)

         ' The lookup ignores case through the dictionary's comparer, so "Bool" maps to "boolean".
         ' An unknown text leaves type Nothing, which skips the property checks below.
         Dim typeText = Me.GetString(row, Column.Type, "Type", Nothing, True)
         Dim type As String = Nothing
         If typeText IsNot Nothing AndAlso Not ColumnTypes.TryGetValue(typeText, type) Then
            Me.AddError(row, Column.Type, "Invalid column type!")
         End If
         If type IsNot Nothing Then
            ' A column of the type, never stored, checks the properties against its class.
            ValidateProperties(row, ExtensionColumnType.Load(type).CreateColumn(Guid.NewGuid().ToString()))
         End If

         ' The repeat within the sheet is checked before the stored columns.
         If Me.Task.Cache.IsColumn(extId, colId) Then
            ' Returning here keeps the repeated row out of every check that follows and out of the
            ' cache.
            Me.AddError(row, Column.CustomID, "Custom ID is not unique!")
            Return
         End If

         ' Nothing means the extension is not stored. Its columns then come only from this sheet.
         Dim ext = Me.Task.Cache.LoadExtension(extId)
         Dim col As ExtensionColumn = Nothing
         If ext Is Nothing Then
            ' Not stored yet: the extension sheet must have named it.
            If Not Me.Task.Cache.IsExtension(extId) Then
               Me.AddError(row, Column.ExtensionCID, "Extension not found!")
               Return
            End If
         Else
            col = ext.Columns.Column(colId)
         End If

         ' Registering the pair makes any later row with the same extension and column Custom ID
         ' fail the uniqueness check above.
         If col Is Nothing Then
            Me.Task.Cache.AddColumn(extId, colId)
         Else
            Me.Task.Cache.AddColumn(col)
            ' The stored type's Custom ID is compared, case-sensitively, with the mapped type
            ' name, for example "int32".
            If type IsNot Nothing AndAlso Not col.ColumnType.CustomId.Equals(type) Then
               Me.AddError(row, Column.Type, "Column Type cannot be changed!")
            End If
         End If

         ' Database names are checked only when the cell has one.
         If Not String.IsNullOrWhiteSpace(databaseName) Then
            If Me.Task.Cache.IsColumnName(extId, databaseName) Then
               Me.AddError(row, Column.DatabaseName, "Database Column Name is not unique!")
            ElseIf col Is Nothing OrElse Not String.Equals(col.ColumnName, databaseName, StringComparison.OrdinalIgnoreCase) Then
               If ext IsNot Nothing AndAlso ext.Columns.ColumnNameExists(databaseName) Then
                  Me.AddError(row, Column.DatabaseName, "Database Column Name is not unique!")
               End If
               ' The name is recorded even when the stored check above failed.
               Me.Task.Cache.AddColumnName(extId, databaseName)
            End If
         End If
      End Sub

      ''' <summary>
      ''' The column passed in is a scratch column whose class decides which cells are checked and
      ''' with which length limits.
      ''' </summary>
      Private Sub ValidateProperties(row As Integer, col As ExtensionColumn)
         Select Case col.ColumnClass
            Case "BooleanColumn"
               Me.GetString(row, Column.Label, "Label", 100, True)
               Me.GetString(row, Column.Icon, "Icon", 50, False)
            Case "DateTimeColumn", "Int32Column", "Int64Column"
               ValidateConstraints(row, col)
               Me.GetString(row, Column.Format, "Format", 50, False)
            Case "DecimalColumn"
               ValidateConstraints(row, col)
               Me.GetString(row, Column.Format, "Format", 50, False)
               If Not Me.GetInt(row, Column.Scale).HasValue Then Me.AddError(row, Column.Scale, "Scale is required.")
            Case "StringColumn"
               ValidateConstraints(row, col)
            Case "MultiSelectListColumn", "SingleSelectListColumn"
               ' The list may come from this workbook or be stored already.
               Dim listId = Me.GetCustomID(row, Column.ListCID, True)
               ' The list passes if a selection list sheet in this workbook named it or it is
               ' already stored.
               If listId IsNot Nothing AndAlso Not Me.Task.Cache.IsList(listId) AndAlso Me.Task.Cache.LoadList(listId) Is Nothing Then
                  Me.AddError(row, Column.ListCID, "Selection List not found!")
               End If
         End Select
      End Sub

      ''' <summary>
      ''' SetConstraints on the scratch column returns a single status, so at most one error is
      ''' added. Each failure status is mapped to the cell it blames, and a Min above Max is
      ''' reported on Min.
      ''' </summary>
      Private Sub ValidateConstraints(row As Integer, col As ExtensionColumn)
         Dim min = Me.GetString(row, Column.Min, "Min", 50, False)
         Dim max = Me.GetString(row, Column.Max, "Max", 50, False)
         Select Case DirectCast(col, IConstrainable).SetConstraints(min, max)
            Case IConstrainable.Status.InvalidFormatMax : Me.AddError(row, Column.Max, "Invalid value.")
            Case IConstrainable.Status.InvalidFormatMin : Me.AddError(row, Column.Min, "Invalid value.")
            Case IConstrainable.Status.InvalidRange : Me.AddError(row, Column.Min, "Min must be less than or equal to Max.")
            Case IConstrainable.Status.InvalidRangeMax : Me.AddError(row, Column.Max, "Value out of range.")
            Case IConstrainable.Status.InvalidRangeMin : Me.AddError(row, Column.Min, "Value out of range.")
         End Select
      End Sub

   End Class

End Namespace
