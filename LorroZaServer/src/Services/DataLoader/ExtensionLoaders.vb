' Loads two worksheets, one defining custom extensions and one defining their columns. Each loader
' runs a validation pass and then an import pass, supplied to DataLoaderBase through _Validate and
' _Import. Validation walks every data row in one session and transaction, reports problems with
' AddError, and fills Task.Cache with the custom IDs, table names and column names it has seen, so
' duplicates inside the sheet are caught as well as clashes with stored data. Import walks the
' same rows in batches, each with its own session and transaction, creating or updating entities
' and registering them in Task.Cache. ColumnLoader looks extensions up through Task.Cache, so
' extension rows need to be handled before column rows.
Imports LorroZa.Core.Extensions
Imports Aspose.Cells

Namespace Services.DataLoader

    ''' <summary>
    ''' Each row describes one extension: a list flag, custom ID, database table name, name and
    ''' description, read from sheet columns 0 to 4.
    ''' </summary>
    Friend NotInheritable Class ExtensionLoader
        Inherits DataLoaderBase

        Friend Sub New(ByVal task As DataLoaderTask, ByVal worksheet As Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#Region " Import "

        ''' <summary>
        ''' Names the sheet column indexes; the row methods pass the same numbers directly.
        ''' </summary>
        Private Enum Column As Integer
            IsList = 0
            CustomID = 1
            DatabaseName = 2
            Name = 3
            Description = 4
        End Enum

        ''' <summary>
        ''' Counts imported rows across all batches and feeds both the per-second progress log and
        ''' the final summary.
        ''' </summary>
        Private RowCount As Integer

        Protected Overrides Sub _Import()

            ' One stopwatch spans every batch, so progress is logged about once a second
            ' regardless of batch boundaries.
            Dim sw = Stopwatch.StartNew

            ' Data rows start at 1 and go in chunks of ROWS_PER_TX; with 250 rows and a chunk size
            ' of 100 the batches would be 1–100, 101–200 and 201–250, with Math.Min clipping the
            ' last one.
            For r = 1 To MaxDataRow Step ROWS_PER_TX
                Dim r2 = Math.Min(MaxDataRow, r + ROWS_PER_TX - 1)

                ' Each batch is wrapped in its own session and transaction, both disposed before
                ' the next batch starts.
                Using New Sydatra.Core.CoreSession
                    Using New Sydatra.Core.CoreTransaction
                        ImportRows(r, r2, sw)
                    End Using
                End Using
            Next

            ' The summary is skipped when no row had a custom ID.
            If RowCount > 0 Then
                Task.LogInfo("Processed {0} Extensions.", RowCount)
            End If

        End Sub

        Private Sub ImportRows(ByVal row1 As Integer, ByVal row2 As Integer, ByVal sw As Stopwatch)
            For row = row1 To row2
                ImportRow(row)

                ' Checked after every row; Restart resets the interval, so the next message comes
                ' about a second later.
                If sw.ElapsedMilliseconds >= 1000 Then
                    Task.LogInfo("Processed {0} Extensions ...", RowCount)
                    sw.Restart()
                End If
            Next
        End Sub

        Private Sub ImportRow(ByVal row As Integer)

            ' Rows without a custom ID in column 1 are skipped entirely and not counted.
            Dim cid = GetCustomID(row, 1, False)
            If cid Is Nothing Then Return

            Dim name = GetString(row, 3, True)
            Dim desc = GetString(row, 4, True)

            ' An extension already known to Task.Cache is updated in place; Nothing means the row
            ' creates a new one.
            Dim ext = Task.Cache.LoadExtension(cid)

            If ext Is Nothing Then
                ext = New Extension(name, desc)
                ' IsList is set only on creation, so changing column 0 for an existing extension
                ' has no effect on import.
                ext.IsList = GetBoolean(row, 0)
            Else
                ext.Name = name
                ext.Description = desc
            End If

            ' Custom ID and table name are applied after the branch, to new and existing
            ' extensions alike.
            ext.SetCustomId(cid, False)
            ext.SetTableName(GetString(row, 2, True))

            ' The extension is persisted before being added to the cache, so column rows imported
            ' later can look it up by custom ID.
            ext.Persist()
            Task.Cache.AddExtension(ext)

            RowCount += 1

        End Sub

#End Region

#Region " Validate "

        ''' <summary>
        ''' Validation covers all rows in a single session and transaction, unlike the batched
        ''' import.
        ''' </summary>
        Protected Overrides Sub _Validate()
            Using New Sydatra.Core.CoreSession
                Using New Sydatra.Core.CoreTransaction

                    For row = 1 To MaxDataRow
                        ValidateRow(row)
                    Next

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Fields are read through the GetString overloads that take a field name, maximum length
        ''' and required flag. The custom ID and table name are then checked for uniqueness against
        ''' both Task.Cache and the database.
        ''' </summary>
        Private Sub ValidateRow(ByVal row As Integer)

            Dim cid = GetCustomID(row, 1, False)
            If cid Is Nothing Then Return

            Dim name = GetString(row, 3, "Name", 50, True)
            Dim desc = GetString(row, 4, "Description", 1000, False)
            Dim tableName = GetDatabaseName(row, 2, "Database Table Name", 100, False)

            ' A custom ID already in the cache means an earlier row of this sheet used it;
            ' validation of this row stops there.
            If Task.Cache.IsExtension(cid) Then
                AddError(row, 1, "Custom ID is not unique!")
                Return
            End If

            ' Nothing means the extension is new: only its custom ID is registered, which is what
            ' ColumnLoader later tests with IsExtension.
            Dim ext = Extension.Load(cid)
            If ext Is Nothing Then

                Task.Cache.AddExtension(cid)

                ' A blank table name is neither checked nor registered. For a new extension the
                ' name must be free in both the cache and the database. A cache hit stops the row;
                ' a database hit is reported, but the name is still registered.
                If Not String.IsNullOrWhiteSpace(tableName) Then
                    If Task.Cache.IsTableName(tableName) Then
                        AddError(row, 2, "Database Table Name is not unique!")
                        Return
                    ElseIf Extension.TableNameExists(tableName) Then
                        AddError(row, 2, "Database Table Name is not unique!")
                    End If
                    Task.Cache.AddTableName(tableName)
                End If

            Else

                ' An existing extension is cached as a whole object, so ColumnLoader finds it
                ' through LoadExtension.
                Task.Cache.AddExtension(ext)

                If Not String.IsNullOrWhiteSpace(tableName) Then
                    If Task.Cache.IsTableName(tableName) Then
                        AddError(row, 2, "Database Table Name is not unique!")
                    ElseIf Not String.Equals(ext.TableName, tableName, StringComparison.OrdinalIgnoreCase) Then
                        If Extension.TableNameExists(tableName) Then
                            AddError(row, 2, "Database Table Name is not unique!")
                        End If
                        Task.Cache.AddTableName(tableName)
                    End If
                End If

            End If

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Each row defines one column of an extension, keyed by the extension's custom ID in column 0
    ''' and the column's custom ID in column 1; columns 6 to 14 hold type-specific settings that
    ''' only some column types use.
    ''' </summary>
    Friend NotInheritable Class ColumnLoader
        Inherits DataLoaderBase

        Friend Sub New(ByVal task As DataLoaderTask, ByVal worksheet As Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#Region " Import "

        Private Enum Column As Integer
            ExtensionCID = 0
            CustomID = 1
            DatabaseName = 2
            Name = 3
            Description = 4
            Type = 5
            Scale = 6
            ListCID = 7
            Format = 8
            Min = 9
            Max = 10
            IsReadOnly = 11
            Label = 12
            Icon = 13
            Tooltip = 14
        End Enum

        Private RowCount As Integer
        ''' <summary>
        ''' Maps the Type text in column 5, ignoring case, to the column type ID passed to
        ''' ExtensionColumnType.Load; for example "Date" becomes "datetime" and "bool" becomes
        ''' "boolean".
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
        ''' Uses the same batching and progress logging as the extension import.
        ''' </summary>
        Protected Overrides Sub _Import()

            Dim sw = Stopwatch.StartNew

            For r = 1 To MaxDataRow Step ROWS_PER_TX
                Dim r2 = Math.Min(MaxDataRow, r + ROWS_PER_TX - 1)

                Using New Sydatra.Core.CoreSession
                    Using New Sydatra.Core.CoreTransaction
                        ImportRows(r, r2, sw)
                    End Using
                End Using
            Next

            If RowCount > 0 Then
                Task.LogInfo("Processed {0} Extension Columns.", RowCount)
            End If

        End Sub

        Private Sub ImportRows(ByVal row1 As Integer, ByVal row2 As Integer, ByVal sw As Stopwatch)
            For row = row1 To row2
                ImportRow(row)

                If sw.ElapsedMilliseconds >= 1000 Then
                    Task.LogInfo("Processed {0} Extension Columns ...", RowCount)
                    sw.Restart()
                End If
            Next
        End Sub

        Private Sub ImportRow(ByVal row As Integer)

            ' Both custom IDs are needed; a row missing either one is skipped without being
            ' counted.
            Dim cid1 = GetCustomID(row, 0, False)
            If cid1 Is Nothing Then Return

            Dim cid2 = GetCustomID(row, 1, False)
            If cid2 Is Nothing Then Return

            Dim name = GetString(row, 3, True)
            Dim desc = GetString(row, 4, True)
            Dim dbname = GetString(row, 2, True)

            ' The extension is expected in Task.Cache, where extension import or validation placed
            ' it; a new column is added to its Columns collection.
            Dim ext = Task.Cache.LoadExtension(cid1)
            Dim extColumn = Task.Cache.LoadColumn(cid1, cid2)

            If extColumn Is Nothing Then
                ' The type is read only when a column is created; an existing column keeps its
                ' type, and validation reports any attempt to change it.
                Dim type = ExtensionColumnType.Load(GetColumnType(row))
                extColumn = type.CreateColumn(name, desc)
                ext.Columns.Add(extColumn)
            Else
                extColumn.Name = name
                extColumn.Description = desc
            End If

            extColumn.SetCustomId(cid2, False)
            extColumn.SetColumnName(GetString(row, 2, True))
            ' IsReadOnly, Tooltip and the database column name are applied on both create and
            ' update.
            extColumn.IsReadOnly = GetBoolean(row, 11)
            extColumn.Tooltip = GetString(row, 14, True)

            ImportProperties(row, extColumn)

            RowCount += 1

        End Sub

        Private Sub ImportProperties(ByVal row As Integer, ByVal col As ExtensionColumn)

            ' Dispatches on the concrete column class, and the casts in the helpers rely on this
            ' match; classes not listed get no extra settings. Decimal columns take constraints,
            ' format and scale; date and integer columns take constraints and format; string
            ' columns take constraints only; list columns take a selection list.
            Select Case col.ColumnClass
                Case "BooleanColumn" : ImportBoolean(row, col)
                Case "DateTimeColumn" : ImportConstraints(row, col) : ImportFormat(row, col)
                Case "DecimalColumn" : ImportConstraints(row, col) : ImportFormat(row, col) : ImportScale(row, col)
                Case "Int32Column" : ImportConstraints(row, col) : ImportFormat(row, col)
                Case "Int64Column" : ImportConstraints(row, col) : ImportFormat(row, col)
                Case "StringColumn" : ImportConstraints(row, col)
                Case "MultiSelectListColumn" : ImportList(row, col)
                Case "SingleSelectListColumn" : ImportList(row, col)
            End Select

        End Sub

        Private Sub ImportBoolean(ByVal row As Integer, ByVal col As ExtensionColumn)
            Dim col2 = DirectCast(col, BooleanColumn)
            col2.Label = GetString(row, 12, True)
            col2.Icon = GetString(row, 13, True)
        End Sub

        Private Sub ImportConstraints(ByVal row As Integer, ByVal col As ExtensionColumn)
            Dim col2 As IConstrainable = DirectCast(col, IConstrainable)
            Dim min = GetString(row, 9, True)
            Dim max = GetString(row, 10, True)
            col2.SetConstraints(min, max)
        End Sub

        Private Sub ImportFormat(ByVal row As Integer, ByVal col As ExtensionColumn)
            Dim col2 As IFormattable = DirectCast(col, IFormattable)
            col2.Format = GetString(row, 8, True)
        End Sub

        Private Sub ImportList(ByVal row As Integer, ByVal col As ExtensionColumn)
            Dim col2 = DirectCast(col, ListColumn)
            ' The selection list is assigned only when the column has none, so an existing column
            ' keeps its list even if column 7 changes.
            If col2.SelectionList Is Nothing Then
                Dim cid = GetString(row, 7, True)
                Dim list = Task.Cache.LoadList(cid)
                col2.SetList(list)
            End If
        End Sub

        Private Sub ImportScale(ByVal row As Integer, ByVal col As ExtensionColumn)
            Dim col2 As DecimalColumn = DirectCast(col, DecimalColumn)
            ' Size is always 28 and only the scale comes from column 6; .Value depends on
            ' ValidateScale having reported a missing scale.
            col2.SetSizeAndScale(28, GetInt(row, 6, Nothing).Value)
        End Sub

        Private Function GetColumnType(ByVal row As Integer) As String
            ' The dictionary indexer throws KeyNotFoundException for unknown type text;
            ' ValidateColumnType reports such rows beforehand.
            Return ColumnTypes(GetString(row, 5, True))
        End Function

#End Region

#Region " Validate "

        Protected Overrides Sub _Validate()
            Using New Sydatra.Core.CoreSession
                Using New Sydatra.Core.CoreTransaction

                    For row = 1 To MaxDataRow
                        ValidateRow(row)
                    Next

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Field lengths, the column type and its type-specific settings are checked first, then
        ''' custom ID and column name uniqueness. Three cases follow: the extension is new in this
        ''' sheet, the extension exists but the column is new, or both already exist.
        ''' </summary>
        Private Sub ValidateRow(ByVal row As Integer)

            Dim cid1 = GetCustomID(row, 0, False)
            If cid1 Is Nothing Then Return

            Dim cid2 = GetCustomID(row, 1, False)
            If cid2 Is Nothing Then Return

            Dim name = GetString(row, 3, "Name", 50, True)
            Dim desc = GetString(row, 4, "Description", 1000, False)
            Dim dbname = GetDatabaseName(row, 2, "Database Column Name", 100, False)
            Dim type = ValidateColumnType(row)

            If type IsNot Nothing Then
                ' A throwaway column with a random name gives ValidateProperties an instance of
                ' the right class, so constraint text is parsed by that type's own rules.
                Dim tempCol = ExtensionColumnType.Load(type).CreateColumn(Guid.NewGuid.ToString, Nothing)
                ValidateProperties(row, tempCol)
            End If

            Dim ext = Task.Cache.LoadExtension(cid1)
            ' Nothing from the cache is valid only if ExtensionLoader validation registered the
            ' extension ID as new; there is then nothing stored to compare against, so only cache
            ' checks apply.
            If ext Is Nothing Then

                If Not Task.Cache.IsExtension(cid1) Then
                    AddError(row, 0, "Extension not found!")
                    Return
                End If

                If Task.Cache.IsColumn(cid1, cid2) Then
                    AddError(row, 1, "Custom ID is not unique!")
                    Return
                End If

                Task.Cache.AddColumn(cid1, cid2)

                If Not String.IsNullOrWhiteSpace(dbname) Then
                    ' Column names are tracked per extension, so the same name may appear under
                    ' different extensions.
                    If Task.Cache.IsColumnName(cid1, dbname) Then
                        AddError(row, 2, "Database Column Name is not unique!")
                        Return
                    End If
                    Task.Cache.AddColumnName(cid1, dbname)
                End If

            Else
                If Task.Cache.IsColumn(cid1, cid2) Then
                    AddError(row, 1, "Custom ID is not unique!")
                    Return
                End If

                ' The column is looked up by custom ID among the extension's stored columns to
                ' tell a new column from an update.
                Dim extColumn = ext.Columns.Column(cid2)
                If extColumn Is Nothing Then

                    Task.Cache.AddColumn(cid1, cid2)

                    If Not String.IsNullOrWhiteSpace(dbname) Then
                        If Task.Cache.IsColumnName(cid1, dbname) Then
                            AddError(row, 2, "Database Column Name is not unique!")
                            Return
                        ElseIf ext.Columns.ColumnNameExists(dbname) Then
                            AddError(row, 2, "Database Column Name is not unique!")
                        End If
                        Task.Cache.AddColumnName(cid1, dbname)
                    End If

                Else

                    'Finish populating the Cache
                    Task.Cache.AddColumn(extColumn)

                    'Validate that the user has not changed the column type
                    If Not extColumn.ColumnType.CustomId.Equals(type) Then
                        AddError(row, 5, "Column Type cannot be changed!")
                    End If

                    If Not String.IsNullOrWhiteSpace(dbname) Then
                        If Task.Cache.IsColumnName(cid1, dbname) Then
                            AddError(row, 2, "Database Column Name is not unique!")
                            Return
                        ElseIf Not String.Equals(extColumn.ColumnName, dbname, StringComparison.OrdinalIgnoreCase) Then
                            If ext.Columns.ColumnNameExists(dbname) Then
                                AddError(row, 2, "Database Column Name is not unique!")
                            End If
                            Task.Cache.AddColumnName(cid1, dbname)
                        End If
                    End If

                End If
            End If

        End Sub

        ''' <summary>
        ''' Records an error and returns Nothing when the text is not a key of ColumnTypes; the
        ''' Nothing makes ValidateRow skip the property checks.
        ''' </summary>
        Private Function ValidateColumnType(ByVal row As Integer) As String

            Dim type = GetString(row, 5, "Type", Nothing, True)
            Dim colType As String = Nothing

            If Not ColumnTypes.TryGetValue(type, colType) Then
                AddError(row, 5, "Invalid column type!")
            End If

            Return colType
        End Function

        Private Sub ValidateProperties(ByVal row As Integer, ByVal col As ExtensionColumn)

            Select Case col.ColumnClass
                Case "BooleanColumn" : ValidateBoolean(row)
                Case "DateTimeColumn" : ValidateConstraints(row, col) : ValidateFormat(row)
                Case "DecimalColumn" : ValidateConstraints(row, col) : ValidateFormat(row) : ValidateScale(row)
                Case "Int32Column" : ValidateConstraints(row, col) : ValidateFormat(row)
                Case "Int64Column" : ValidateConstraints(row, col) : ValidateFormat(row)
                Case "StringColumn" : ValidateConstraints(row, col)
                Case "MultiSelectListColumn" : ValidateList(row)
                Case "SingleSelectListColumn" : ValidateList(row)
            End Select

        End Sub

        ''' <summary>
        ''' The values are read only through the validating GetString overload with its name, limit
        ''' and required flag; nothing else uses them.
        ''' </summary>
        Private Sub ValidateBoolean(ByVal row As Integer)
            Dim lbl = GetString(row, 12, "Label", 100, True)
            Dim icon = GetString(row, 13, "Icon", 50, False)
        End Sub

        Private Sub ValidateConstraints(ByVal row As Integer, ByVal col As ExtensionColumn)
            Dim col2 As IConstrainable = DirectCast(col, IConstrainable)
            Dim min = GetString(row, 9, "Min", 50, False)
            Dim max = GetString(row, 10, "Max", 50, False)
            ' SetConstraints returns a status that picks the cell to blame. Max problems go on
            ' column 10; Min problems and a Min above Max go on column 9; any other status adds no
            ' error.
            Select Case col2.SetConstraints(min, max)
                Case IConstrainable.Status.Max : AddError(row, 10, "Invalid value.")
                Case IConstrainable.Status.Min : AddError(row, 9, "Invalid value.")
                Case IConstrainable.Status.MinMax : AddError(row, 9, "Min must be less than or equal to Max.")
                Case IConstrainable.Status.MaxRange : AddError(row, 10, "Value out of range.")
                Case IConstrainable.Status.MinRange : AddError(row, 9, "Value out of range.")
            End Select
        End Sub

        ''' <summary>
        ''' As in ValidateBoolean, only the length-limited read of Format is needed.
        ''' </summary>
        Private Sub ValidateFormat(ByVal row As Integer)
            Dim val = GetString(row, 8, "Format", 50, False)
        End Sub

        Private Sub ValidateScale(ByVal row As Integer)
            ' Scale must be present for decimal columns because ImportScale reads it with .Value.
            Dim val = GetInt(row, 6, Nothing)
            If Not val.HasValue Then
                AddError(row, 6, "Scale is required.")
            End If
        End Sub

        Private Sub ValidateList(ByVal row As Integer)
            Dim cid = GetCustomID(row, 7, True)
            ' A list is accepted if its ID was registered as new during list validation or
            ' Task.Cache can load it.
            If Not Task.Cache.IsList(cid) AndAlso Task.Cache.LoadList(cid) Is Nothing Then
                AddError(row, 7, "Selection List not found!")
            End If
        End Sub

#End Region

    End Class

End Namespace
