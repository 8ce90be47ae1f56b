' Loads selection lists keyed by a custom ID, each with a name, a description, a data type and,
' for decimals, a scale. _Validate rejects IDs repeated in the sheet and parses the type. For
' lists already stored, it also checks that the new type and scale can be reached from the current
' definition. _Import then loads or creates each list, alters it, stamps the ID on it and persists
' it, counting imported rows in RowCount.
Imports Aspose.Cells
Imports System
Imports System.Diagnostics
Imports Sydatra
Imports Sydatra.Core
Imports LorroZa.Core.Extensions


Namespace Services.DataLoader
	Friend NotInheritable Class ListLoader
		Inherits DataLoaderBase

		Private Enum Column
			CustomID
			Name
			Description
			Type
			Scale
		End Enum

		''' <summary>
		''' Counts only rows that have a custom ID, so the progress and final log lines report
		''' imported lists rather than rows scanned.
		''' </summary>
		Private RowCount As Integer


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
					' PutValues runs once per chunk, after that chunk's transaction block ends but
					' while its session is still open.
					PutValues()
				End Using
				startRow += MaxRows
			Loop
			If RowCount > 0 Then
				Task.LogInfo("Processed {0} Selection Lists.", RowCount)
			End If
		End Sub

		Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
			For row As Integer = row1 To row2
				ImportRow(row)
				If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
					Task.LogInfo("Processed {0} Selection Lists ...", RowCount)
					sw.Restart()
				End If
			Next row
		End Sub

		Private Sub ImportRow(row As Integer)
			Dim id As String = GetString(row, CInt(Column.CustomID), True)
			If id Is Nothing Then
				Return
			Else
				Dim name As String = GetString(row, CInt(Column.Name), True)
				Dim description As String = GetString(row, CInt(Column.Description), True)
				Dim type As SelectionListDataType = GetDataType(row)
				Dim dataPrecision As Integer = 0
				Dim numDec As Integer = 0
				' Only Decimal carries precision and scale. Type "decimal" with Scale 4 gives
				' Alter(Decimal, 28, 4), while any other type gives Alter(type, 0, 0). A blank
				' scale falls back to 0.
				If type = SelectionListDataType.Decimal Then
					dataPrecision = 28
					numDec = CInt(GetInt(row, CInt(Column.Scale), 0))
				End If

				Dim list As SelectionList = Task.Cache.LoadList(id)
				If list Is Nothing Then
					list = New SelectionList(type, name, description)
				Else
					list.Name = name
				End If
				list.Alter(type, dataPrecision, numDec)
				list.SetCustomId(id, True)
				list.Persist()
				Task.Cache.AddList(list)
				RowCount += 1
			End If
		End Sub

		Protected Overrides Sub _Validate()
			Using session As New CoreSession(),
					transaction As New CoreTransaction()

				For row As Integer = 1 To MaxDataRow
					ValidateRow(row)
				Next row
			End Using
		End Sub

		Private Sub ValidateRow(row As Integer)
			Dim id As String = GetCustomID(row, CInt(Column.CustomID), False)
			If id IsNot Nothing Then
				GetString(row, CInt(Column.Name), NameOf(Column.Name), 50, True)
				GetString(row, CInt(Column.Description), NameOf(Column.Description), 1000, False)
				Dim type As SelectionListDataType = GetDataType(row)

				Dim dataPrecision As Integer = 0
				Dim numDec As Integer = 0
				If type = SelectionListDataType.Decimal Then
					dataPrecision = 28
					numDec = CInt(GetInt(row, CInt(Column.Scale), 0))
					Dim decVal As Integer? = GetInt(row, CInt(Column.Scale), Nothing)
					If Not decVal.HasValue Then
						AddError(row, CInt(Column.Scale), "Scale is required!")
					Else
						numDec = decVal.Value
					End If
				End If

				' A custom ID already registered in the task cache, for example by an earlier row
				' of this sheet, is reported as not unique. Otherwise the ID, or the loaded list,
				' is registered so that later rows see it.
				If Task.Cache.IsList(id) Then
					AddError(row, CInt(Column.CustomID), "Custom ID is not unique!")
				Else
					Dim list As SelectionList = SelectionList.Load(id)
					If list Is Nothing Then
						Task.Cache.AddList(id)
					Else
						Task.Cache.AddList(list)
						If Not list.IsAlterableTo(type, dataPrecision, numDec) Then
							AddError(row, CInt(Column.Type), "Cannot change to this Type and/or Scale!")
						End If
					End If
				End If
			End If
		End Sub

		Private Function GetDataType(row As Integer) As SelectionListDataType
			Const ColType As Integer = CInt(Column.Type)
			Dim type As SelectionListDataType
			' TryParse ignores case, so "DECIMAL" matches. If parsing fails, the error is recorded
			' and type stays at the enum's default value.
			If Not [Enum].TryParse(GetString(row, ColType, NameOf(Column.Type), Nothing, True), True, type) Then
				AddError(row, ColType, "Invalid data type!")
			End If
			Return type
		End Function
	End Class
End Namespace
