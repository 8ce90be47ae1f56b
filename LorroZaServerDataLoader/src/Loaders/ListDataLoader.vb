' Loads extension values for business entities, one worksheet row per entity reference with one
' column per extension. Validation must run first: it records columns with blank headers in
' Ignored, checks the remaining headers, then checks each row's entity reference and extension
' cells inside one DataSession. Import walks the rows in batches of ROWS_PER_TX, each batch in its
' own DataSession. For each row it resolves the entity, imports every non-ignored extension cell
' and flushes the row, and it calls PutValues once the batch's session has closed.
Imports Aspose.Cells
Imports Sydatra.Data

Namespace Loaders

   ''' <summary>
   ''' Loads data for a specific Entity types into separate Extensions using a QB (Query By) colum as the Business Entity
   ''' </summary>
   ''' 
   Friend NotInheritable Class ListDataLoader
      Inherits ExtLoader

#Region "Fields and Types"

      Private Enum Column
         RowID = 0
         Entity = 1
         Extension1 = 2
      End Enum

      ''' <summary>
      ''' Column indexes whose header is blank. ValidateHeaders fills this set and both ValidateData
      ''' and ImportRow read it, so it stays empty until validation has run.
      ''' </summary>
      Private ReadOnly Ignored As New HashSet(Of Integer)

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
            Using New DataSession
               ImportRows(i, nextRow, sw)
            End Using
            PutValues()
         Next

         Task.LogInfo("Processed {0} list rows.", MaxDataRow)
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i As Integer = row1 To row2
            ImportRow(i)

            If sw.ElapsedMilliseconds >= 1000 Then
               Task.LogInfo("Processed {0} list rows ...", i)

               sw.Restart()
            End If
         Next
      End Sub

      Private Sub ImportRow(row As Integer)
         Dim entRef As String = GetString(row, Column.Entity, True)
         If entRef Is Nothing Then
            Return
         End If
         '
         ' This is the ParentID column
         '
         Dim parentID As Integer = GetInt(row, Column.RowID, 0).Value

         Dim entID As Integer = ImportEntRef(row, Column.Entity, entRef)

         For col As Integer = Column.Extension1 To MaxDataColumn
            If Ignored.Contains(col) Then
               Continue For
            End If

            ImportExtension(row, col, entID, parentID)
         Next
         ' Each row's pending extension values are flushed once all of its columns are handled.
         FlushDAO(row, 0)
      End Sub

      Protected Overrides Sub OnValidate()
         Using New DataSession
            ' Headers are validated before data because ValidateData relies on the Ignored set
            ' built here.
            ValidateHeaders()
            ValidateData()
         End Using
      End Sub

      Private Sub ValidateHeaders()
         For col As Integer = Column.Extension1 To MaxDataColumn
            Dim header As String = GetHeader(col)
            If header Is Nothing Then
               Ignored.Add(col)
            Else
               ValidateExtensionHeader(col, header, True)
            End If
         Next
      End Sub

      Private Sub ValidateData()
         For row As Integer = 1 To MaxDataRow
            Dim entRef As String = GetString(row, Column.Entity, True)
            If entRef Is Nothing Then
               Continue For
            End If
            GetInt(row, Column.RowID, Nothing)
            ValidateEntRef(row, Column.Entity, entRef)
            For col As Integer = Column.Extension1 To MaxDataColumn
               If Ignored.Contains(col) Then
                  Continue For
               End If

               ValidateExtension(row, col)
            Next
         Next
      End Sub

#End Region 'Methods

   End Class

End Namespace
