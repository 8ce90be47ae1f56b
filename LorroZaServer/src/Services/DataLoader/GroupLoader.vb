' Loads user groups, each with a name and a description, from a worksheet. _Validate checks the
' cell lengths and records each name in the task cache. _Import then creates missing groups in
' committed chunks of ten rows and registers each new group in that cache, so later lookups by
' name find it. For groups that already exist, it updates the description.
Imports Aspose.Cells
Imports System
Imports System.Diagnostics
Imports Sydatra
Imports Sydatra.Core
Imports LorroZa.Core.Security


Namespace Services.DataLoader
	Friend NotInheritable Class GroupLoader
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
			Task.LogInfo("Processed {0} groups.", MaxDataRow)
		End Sub

		Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
			For row As Integer = row1 To row2
				ImportRow(row)
				If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
					Task.LogInfo("Processed {0} groups ...", row)
					sw.Restart()
				End If
			Next row
		End Sub

		Private Sub ImportRow(row As Integer)
			Dim name As String = GetString(row, CInt(Column.Name), True)
			Dim description As String = GetString(row, CInt(Column.Description), True)
			Dim gr As Group = Task.Cache.GetGroup(name)
			If gr Is Nothing Then
				gr = New Group(name, description)
				gr.Persist()
				Task.Cache.AddGroup(gr)
			Else
				' The description of an existing group is overwritten unconditionally, even with
				' Nothing.
				gr.Description = description
			End If
		End Sub

		Protected Overrides Sub _Validate()
			For row As Integer = 1 To MaxDataRow
				Dim name As String = GetString(row, CInt(Column.Name), NameOf(Column.Name), 255, True)
				GetString(row, CInt(Column.Description), NameOf(Column.Description), 1000, False)
				If name IsNot Nothing Then
					' Validation here opens no session. It only checks the cells (the name is
					' required and may be up to 255 characters) and records each name in the
					' shared task cache.
					Task.Cache.AddGroupName(name)
				End If
			Next row
		End Sub
	End Class
End Namespace
