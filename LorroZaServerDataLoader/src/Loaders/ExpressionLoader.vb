' Imports named expressions from a worksheet, one row per expression, and checks those rows before
' import. OnValidate walks every data row inside one DataSession. It checks the name format and
' field lengths, and parses each expression to report syntax errors and tag references the task
' cache does not know. OnImport splits the rows into batches of ROWS_PER_TX, opens a DataSession
' for each batch and hands each range on row by row. Each row creates a missing expression or
' updates the existing one found by name.
Imports Aspose.Cells
Imports Sydatra.Data
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Tags

Namespace Loaders

   Friend NotInheritable Class ExpressionLoader
      Inherits DataLoader

      ''' <summary>
      ''' Enum values 0, 1 and 2 serve as the column indexes for GetString and AddError, so their
      ''' order must match the worksheet layout.
      ''' </summary>
      Private Enum Column As Integer
         Name
         Description
         Expression
      End Enum

      Friend Sub New(task As DataLoaderTask, worksheet As Worksheet)
         MyBase.New(task, worksheet)
      End Sub

      Protected Overrides Sub OnImport()
         Dim sw = Stopwatch.StartNew()
         Dim batchSize As Integer = ROWS_PER_TX
         For i As Integer = 1 To Me.MaxDataRow Step batchSize
            ' With 250 data rows and a batch size of 100, the loop yields the ranges 1–100,
            ' 101–200 and 201–250, and Math.Min clips the last one.
            Dim row2 = Math.Min(Me.MaxDataRow, i + batchSize - 1)
            Using ds = New DataSession()
               Me.ImportRows(i, row2, sw)
            End Using
         Next
         Me.Task.LogInfo("Processed {0} expressions.", Me.MaxDataRow)
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i = row1 To row2
            Me.ImportRow(i)
            ' One stopwatch is shared across all batches and restarted after each message, so
            ' progress is logged at most about once per second.
            If sw.ElapsedMilliseconds >= 1000 Then
               Me.Task.LogInfo("Processed {0} expressions ...", i)
               sw.Restart()
            End If
         Next
      End Sub

      Private Sub ImportRow(row As Integer)

         Dim name = Me.GetString(row, Column.Name, True)
         ' Rows whose name comes back as Nothing are neither created nor updated.
         If name Is Nothing Then Return

         Dim description = Me.GetString(row, Column.Description, True)
         Dim expr = Me.GetString(row, Column.Expression, True)

         Dim expression = NamedExpression.Load(name)
         If expression Is Nothing Then
            expression = New NamedExpression(name, description, expr)
            expression.Persist()
         Else
            ' For an existing expression, a description or text that comes back as Nothing leaves
            ' the stored value unchanged rather than clearing it.
            If description IsNot Nothing Then expression.Description = description
            If expr IsNot Nothing Then expression.Text = expr
         End If
      End Sub

      Protected Overrides Sub OnValidate()
         Using ds = New DataSession()
            For row As Integer = 1 To Me.MaxDataRow
               Dim name = Me.GetString(row, Column.Name, "Name", 50, False)
               If name IsNot Nothing Then

                  ' Expression names must satisfy the same pattern as tags, and the error message
                  ' is built from that pattern.
                  If Not Tag.Pattern.IsMatch(name) Then
                     Me.AddError(row, Column.Name, Tag.Pattern.GetMessage("Name"))
                  End If

                  Dim description = Me.GetString(row, Column.Description, "Description", 1000, False)
                  Dim text = Me.GetString(row, Column.Expression, "Expression", Nothing, True)
                  If text IsNot Nothing Then
                     Me.ValidateExpression(row, text)
                  End If

               End If
            Next
         End Using
      End Sub

      Private Sub ValidateExpression(row As Integer, text As String)
         Try
            Dim expr = ExpressionCache.GetExpression(text)
            Dim undef = Me.GetUndefined(expr)
            If undef.Count > 0 Then
               ' Undefined names are sorted and joined into a single error, so references to b and
               ' a give "Undefined tags: a, b".
               Me.AddError(row, Column.Expression, "Undefined tags: {0}", String.Join(", ", From n In undef Order By n))
            End If
         Catch ex As SyntaxException
            Me.AddError(row, Column.Expression, ex.Message)
         End Try
      End Sub

      Private Function GetUndefined(expr As Expression) As TagSet
         Dim undef As New TagSet()
         ' Only tags already present in the task cache count as defined, so a tag missing from
         ' that cache is reported even if it is referenced correctly.
         Dim defined = Me.Task.Cache.GetTags()
         For Each tag As String In expr.TagReferences
            If Not defined.Contains(tag) Then undef.Add(tag)
         Next
         Return undef
      End Function

   End Class

End Namespace
