' Imports extension definitions keyed by custom ID from a worksheet, and validates those rows
' first. OnValidate checks each row in one DataSession and records the custom IDs and database
' table names it sees in the task cache. This catches duplicates within the sheet as well as
' clashes with stored extensions. OnImport processes rows in ROWS_PER_TX batches, each in its own
' DataSession. It creates or updates each extension, persists it and registers it in the task
' cache. After at least one row has been imported, the shared TableCache is cleared.
Imports Sydatra.Data
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Extensions.Cache

Namespace Loaders

   Friend NotInheritable Class ExtensionLoader
      Inherits DataLoader

      Private Enum Column As Integer
         IsList
         CustomID
         DatabaseName
         Name
         Description
      End Enum

      ''' <summary>
      ''' Counts the rows with a custom ID handled during import; it feeds the progress messages and
      ''' decides whether TableCache is cleared.
      ''' </summary>
      Private RowCount As Integer

      Friend Sub New(task As DataLoaderTask, worksheet As Aspose.Cells.Worksheet)
         MyBase.New(task, worksheet)
      End Sub

      Protected Overrides Sub OnImport()
         Dim sw = Stopwatch.StartNew()
         Dim batchSize As Integer = ROWS_PER_TX
         For i As Integer = 1 To Me.MaxDataRow Step batchSize
            Dim row2 = Math.Min(Me.MaxDataRow, i + batchSize - 1)
            Using ds = New DataSession()
               Me.ImportRows(i, row2, sw)
            End Using
         Next

         If Me.RowCount > 0 Then
            TableCache.Instance.Clear()
            ' This logs RowCount, so rows without a custom ID are not included in the total.
            Me.Task.LogInfo("Processed {0} Extensions.", RowCount)
         End If

      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i = row1 To row2
            Me.ImportRow(i)
            If sw.ElapsedMilliseconds >= 1000 Then
               Me.Task.LogInfo("Processed {0} Extensions ...", RowCount)
               sw.Restart()
            End If
         Next
      End Sub

      Private Sub ImportRow(row As Integer)
         Dim customId = Me.GetCustomID(row, Column.CustomID, False)
         ' Rows without a custom ID are skipped and not counted.
         If customId IsNot Nothing Then
            Dim name = Me.GetString(row, Column.Name, True)
            Dim description = Me.GetString(row, Column.Description, True)

            Dim ext = Me.Task.Cache.LoadExtension(customId)
            If ext Is Nothing Then
               ext = New Extension(name, description)
               ' IsList is read only when an extension is created; an existing extension keeps its
               ' stored value whatever the cell says.
               ext.IsList = Me.GetBoolean(row, Column.IsList)
            Else
               ' For an existing extension, name and description are assigned unconditionally, so
               ' a Nothing value from the cell replaces the stored one.
               ext.Name = name
               ext.Description = description
            End If
            ' The custom ID and table name are set on both new and existing extensions before
            ' persisting.
            ext.SetCustomId(customId, False)
            ext.SetTableName(Me.GetString(row, Column.DatabaseName, True))
            ext.Persist()

            Me.Task.Cache.AddExtension(ext)

            Me.RowCount += 1
         End If
      End Sub

      Protected Overrides Sub OnValidate()
         Using ds = New DataSession()
            For row As Integer = 1 To Me.MaxDataRow
               Me.ValidateRow(row)
            Next
         End Using
      End Sub

      Private Sub ValidateRow(row As Integer)
         Dim customId = Me.GetCustomID(row, Column.CustomID, False)  '-- unique & required
         If customId IsNot Nothing Then
            Dim name = Me.GetString(row, Column.Name, "Name", 50, True)
            Dim description = Me.GetString(row, Column.Description, "Description", 1000, False)
            Dim databaseName = Me.GetDatabaseName(row, Column.DatabaseName, "Database Table Name", 100, False)

            ' A custom ID already recorded in the task cache, for instance by an earlier row of
            ' this sheet, is reported as a duplicate and its table name is not checked.
            If Me.Task.Cache.IsExtension(customId) Then
               Me.AddError(row, Column.CustomID, "Custom ID is not unique!")
            Else
               Dim ext = Extension.Load(customId)
               If ext Is Nothing Then
                  '-- check the cache in case it isn't persisted yet
                  Me.Task.Cache.AddExtension(customId)

                  If Not String.IsNullOrWhiteSpace(databaseName) Then
                     If Me.Task.Cache.IsTableName(databaseName) Then
                        Me.AddError(row, Column.DatabaseName, "Database Table Name is not unique!")
                     Else
                        If Extension.TableNameExists(databaseName) Then
                           Me.AddError(row, Column.DatabaseName, "Database Table Name is not unique!")
                        End If
                        ' The table name is recorded even when it clashes with the database, so a
                        ' later row reusing it is also reported.
                        Me.Task.Cache.AddTableName(databaseName)
                     End If
                  End If

               Else
                  ' An extension that is already stored is registered in the cache, so a later row
                  ' with the same custom ID fails the uniqueness check.
                  Me.Task.Cache.AddExtension(ext)

                  If Not String.IsNullOrWhiteSpace(databaseName) Then
                     If Me.Task.Cache.IsTableName(databaseName) Then
                        Me.AddError(row, Column.DatabaseName, "Database Table Name is not unique!")
                     ElseIf Not String.Equals(ext.TableName, databaseName, StringComparison.OrdinalIgnoreCase) Then
                        If Extension.TableNameExists(databaseName) Then
                           Me.AddError(row, Column.DatabaseName, "Database Table Name is not unique!")
                        End If
                        Me.Task.Cache.AddTableName(databaseName)
                     End If
                  End If

               End If
            End If

         End If
      End Sub

   End Class

End Namespace
