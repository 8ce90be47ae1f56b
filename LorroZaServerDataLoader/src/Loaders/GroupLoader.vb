' Imports group rows from a worksheet whose first column holds the group name and whose second
' holds its description. Validation walks every data row and records each non-blank name in the
' task cache. Import then runs in batches of ROWS_PER_TX rows, each batch inside its own
' DataSession. It creates groups the cache does not know and updates the description of those it
' does. New groups go into the cache after they are persisted, so a later row with the same name
' updates the group rather than creating it again.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Data.Criteria
Imports Sydatra.Core.Security

Imports LorroZa.Core.Security

Imports Aspose.Cells

Namespace Loaders

   Friend NotInheritable Class GroupLoader
      Inherits DataLoader

#Region "Fields and Types"

      Private Enum Column
         Name = 0
         Description = 1
      End Enum

#End Region 'Fields and Types

#Region "Constructors"

      Friend Sub New(task As DataLoaderTask, worksheet As Worksheet)
         MyBase.New(task, worksheet)
      End Sub

#End Region 'Constructors

#Region "Methods"

      ' Method - OnImport
      '
      Protected Overrides Sub OnImport()
         Dim sw As Stopwatch = Stopwatch.StartNew()
         ' Batch bounds: if ROWS_PER_TX were 100 and MaxDataRow were 250, the sessions would cover
         ' rows 1-100, 101-200 and 201-250, with Math.Min clamping the last batch.
         For i As Integer = 1 To MaxDataRow Step ROWS_PER_TX
            Dim nextRow As Integer = Math.Min(MaxDataRow, i + ROWS_PER_TX - 1)
            Using New DataSession
               ImportRows(i, nextRow, sw)
            End Using
         Next

         Task.LogInfo("Processed {0} groups.", MaxDataRow)
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i As Integer = row1 To row2
            ImportRow(i)

            ' One stopwatch spans all batches, so progress is logged about once per second no
            ' matter where batch boundaries fall.
            If sw.ElapsedMilliseconds >= 1000 Then
               Task.LogInfo("Processed {0} groups ...", i)

               sw.Restart()
            End If
         Next
      End Sub

      Private Sub ImportRow(row As Integer)
         Dim name As String = GetString(row, Column.Name, True)
         If name Is Nothing Then
            Return
         End If

         Dim desc As String = GetString(row, Column.Description, True)

         Dim df As Group = Task.Cache.GetGroup(name)
         If df Is Nothing Then
            df = New Group(name, desc)
            DirectCast(df, PersistableBase(Of Identity, Integer)).Persist()
            Task.Cache.AddGroup(df)
         Else
            ' Existing groups take the cell's description as read, so whatever GetString returns
            ' for a blank cell replaces the old text.
            df.Description = desc
         End If
      End Sub

      Protected Overrides Sub OnValidate()
         For row As Integer = 1 To MaxDataRow
            Dim name As String = GetString(row, Column.Name, "Name", 255, False)
            If name Is Nothing Then
               Continue For
            End If

            Dim desc As String = GetString(row, Column.Description, "Description", 1000, False)

            Task.Cache.AddGroupName(name)
         Next
      End Sub

#End Region 'Methods

   End Class

End Namespace
