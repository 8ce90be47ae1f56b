' Loads tags, one per row with a name and a description. Validation checks each non-blank name
' against Tag.Pattern and registers it in the task cache. Import runs in batches of ROWS_PER_TX
' rows, each in its own DataSession; it looks each tag up by name in the store, persists new ones
' and updates the descriptions of existing ones. TagCache is invalidated once after all batches
' are done.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Tags
Imports Aspose.Cells

Namespace Loaders

   ''' <summary>
   ''' Map-Load-Validate Tags.
   ''' </summary>
   '''
   Friend NotInheritable Class TagLoader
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

      Protected Overrides Sub OnImport()
         Dim sw As Stopwatch = Stopwatch.StartNew()
         For i As Integer = 1 To MaxDataRow Step ROWS_PER_TX
            Dim nextRow As Integer = Math.Min(MaxDataRow, i + ROWS_PER_TX - 1)
            Using ds As New DataSession
               ImportRows(i, nextRow, sw)
            End Using
         Next

         TagCache.Invalidate()

         Task.LogInfo("Processed {0} tags.", MaxDataRow)
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i As Integer = row1 To row2
            ImportRow(i)

            If sw.ElapsedMilliseconds >= 1000 Then
               Task.LogInfo("Processed {0} tags ...", i)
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

         ' Unlike groups, tags are found with Tag.Load rather than through the task cache.
         Dim df As Tag = Tag.Load(name)
         If df Is Nothing Then
            df = New Tag(name, desc)
            DirectCast(df, PersistableBase(Of Tag, Guid)).Persist()
         Else
            ' A blank description cell leaves an existing tag's description unchanged instead of
            ' clearing it.
            If desc IsNot Nothing Then
               df.Description = desc
            End If
         End If
      End Sub

      Protected Overrides Sub OnValidate()
         Using New DataSession
            For row As Integer = 1 To MaxDataRow
               Dim name As String = GetString(row, Column.Name, "Name", 50, False)
               If name Is Nothing Then
                  Continue For
               End If

               ' A name that fails Tag.Pattern is reported with the pattern's own message but is
               ' still registered below.
               If Not Tag.Pattern.IsMatch(name) Then
                  AddError(row, Column.Name, Tag.Pattern.GetMessage("Name"))
               End If

               Dim desc As String = GetString(row, Column.Description, "Description", 1000, False)

               Task.Cache.AddTag(name)
            Next
         End Using
      End Sub

#End Region 'Methods

   End Class

End Namespace
