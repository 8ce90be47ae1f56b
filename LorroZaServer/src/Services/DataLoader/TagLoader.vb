' Loads tags, each with a name and a description, from a worksheet. _Validate checks each
' non-blank name against Tag.Pattern and a 50-character limit, then adds it to the task cache.
' _Import creates missing tags or updates descriptions in committed chunks of ten rows. After all
' chunks are done, it invalidates TagCache once.
Imports Aspose.Cells
Imports System
Imports System.Diagnostics
Imports Sydatra
Imports Sydatra.Core
Imports LorroZa.Core.Tags


Namespace Services.DataLoader
	Friend NotInheritable Class TagLoader
		Inherits DataLoaderBase

		Private Enum Column
			Name
			Description
		End Enum


		Friend Sub New(task As DataLoaderTask, worksheet As Worksheet)
			MyBase.New(task, worksheet)
		End Sub

		Protected Overrides Sub _Import()
			Const MaxRows As Integer = 10
			Dim sw = Stopwatch.StartNew()

			Dim startRow = 1
			Do While startRow <= MaxDataRow
				Dim endRow = Math.Min(MaxDataRow, startRow + MaxRows - 1)
				Using New CoreSession()
					Using New CoreTransaction()
						ImportRows(startRow, endRow, sw)
					End Using
				End Using
				startRow += MaxRows
			Loop
			' This runs once, after every chunk has committed, so all new tags are already
			' persisted when the cache is invalidated.
			TagCache.Invalidate()
			Task.LogInfo("Processed {0} tags.", MaxDataRow)
		End Sub

		Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
			For row As Integer = row1 To row2
				ImportRow(row)
				If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
					Task.LogInfo("Processed {0} tags ...", row)
					sw.Restart()
				End If
			Next row
		End Sub

		Private Sub ImportRow(row As Integer)
			Dim name As String = GetString(row, CInt(Column.Name), True)
			If name IsNot Nothing Then
				Dim description As String = GetString(row, CInt(Column.Description), True)
				Dim tg As Tag = Tag.Load(name)
				If tg Is Nothing Then
					tg = New Tag(name, description)
					tg.Persist()
				Else
					' A blank description cell leaves the stored description unchanged, while a
					' new tag is persisted with whatever the cell held.
					If description IsNot Nothing Then
						tg.Description = description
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
						' Names validated here join the task cache, which ExpressionLoader queries
						' through Task.Cache.GetTags when it looks for undefined tag references.
						Task.Cache.AddTag(name)
					End If
				Next row
			End Using
		End Sub
	End Class
End Namespace
