' Loads named expressions from a worksheet, one per row, each with a name, a description and
' expression text. _Validate checks every row inside one session and transaction: it parses each
' text and reports any tag reference missing from the task cache. _Import then creates or updates
' the expressions in committed chunks. Rows with a blank name are skipped in both passes.
Imports Aspose.Cells
Imports System
Imports System.Diagnostics
Imports System.Linq
Imports Sydatra
Imports Sydatra.Core
Imports LorroZa.Core.Tags


Namespace Services.DataLoader
	Friend NotInheritable Class ExpressionLoader
		Inherits DataLoaderBase

		''' <summary>
		''' The enum values serve as column indexes: Name is 0, Description is 1 and Text is 2.
		''' </summary>
		Private Enum Column
			Name
			Description
			Text
		End Enum


		Friend Sub New(task As DataLoaderTask, worksheet As Worksheet)
			MyBase.New(task, worksheet)
		End Sub

		Protected Overrides Sub _Import()
			Const MaxRows As Integer = 10
			Dim sw = Stopwatch.StartNew()

			Dim startRow = 1
			Do While startRow <= MaxDataRow
				' Rows are imported in chunks of MaxRows, each chunk under its own session and
				' transaction. With MaxDataRow 23 the chunks are 1-10, 11-20 and 21-23, because
				' Min caps the last chunk at 23.
				Dim endRow = Math.Min(MaxDataRow, startRow + MaxRows - 1)
				Using New CoreSession()
					Using New CoreTransaction()
						ImportRows(startRow, endRow, sw)
					End Using
				End Using
				startRow += MaxRows
			Loop
			Task.LogInfo("Processed {0} expressions.", MaxDataRow)
		End Sub

		Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
			For row As Integer = row1 To row2
				ImportRow(row)
				' The stopwatch runs across all chunks and restarts after each progress line, so
				' at most one line is logged per LOG_ELAPSED_MS.
				If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
					Task.LogInfo("Processed {0} expressions ...", row)
					sw.Restart()
				End If
			Next row
		End Sub

		Private Sub ImportRow(row As Integer)
			Dim name As String = GetString(row, CInt(Column.Name), True)
			If name IsNot Nothing Then
				Dim description As String = GetString(row, CInt(Column.Description), True)
				Dim text As String = GetString(row, CInt(Column.Text), True)
				Dim expr As NamedExpression = NamedExpression.Load(name)
				If expr Is Nothing Then
					expr = New NamedExpression(name, description, text)
					expr.Persist()
				Else
					' An existing expression keeps its stored description or text when the cell
					' yields Nothing; only values that are supplied overwrite.
					If description IsNot Nothing Then
						expr.Description = description
					End If
					If text IsNot Nothing Then
						expr.Text = text
					End If
				End If
			End If
		End Sub

		Protected Overrides Sub _Validate()
			Using session As New CoreSession(),
					transaction As New CoreTransaction()

				For row As Integer = 1 To MaxDataRow
					Dim name As String = GetString(row, CInt(Column.Name), NameOf(Column.Name), 50, False)
					If name IsNot Nothing Then
						If Not Tag.Pattern.IsMatch(name) Then
							AddError(row, CInt(Column.Name), Tag.Pattern.GetMessage(NameOf(Column.Name)))
						End If
						GetString(row, CInt(Column.Description), NameOf(Column.Description), 1000, False)
						Dim text As String = GetString(row, CInt(Column.Text), NameOf(Column.Text), Nothing, False)
						If text IsNot Nothing Then
							ValidateExpression(row, text)
						End If
					End If
				Next row
			End Using
		End Sub

		Private Sub ValidateExpression(row As Integer, text As String)
			Try
				Dim expr As Expression = ExpressionCache.GetExpression(text)
				Dim undefined As TagSet = GetUndefined(expr)
				' The references are sorted before they are joined, so missing "b" and "a" are
				' reported as "Undefined tags: a, b".
				If undefined.Count > 0 Then
					AddError(row, CInt(Column.Text), "Undefined tags: {0}", String.Join(", ", undefined.OrderBy(Function(n) n)))
				End If
			Catch ex As SyntaxException
				AddError(row, CInt(Column.Text), ex.Message)
			End Try
		End Sub

		Private Function GetUndefined(expr As Expression) As TagSet
			Dim tagsNotFound As New TagSet
			Dim definedTags = Task.Cache.GetTags()
			For Each tagName As String In expr.References
				If Not definedTags.Contains(tagName) Then
					tagsNotFound.Add(tagName)
				End If
			Next tagName
			Return tagsNotFound
		End Function
	End Class
End Namespace
