' Loads selection-list definitions: custom ID, name, description, data type and, for Decimal
' lists, a scale cell. Validation rejects custom IDs repeated in the workbook and registers each
' new ID or stored list in the task cache. For stored lists it also checks that the requested type
' and scale can be applied. Import runs ROWS_PER_TX rows per DataSession with PutValues after each
' batch. Each row creates or renames its list, applies the type through Alter, sets the custom ID,
' persists the list and caches it so later lookups through Task.Cache.LoadList find it. RowCount
' drives the final log and decides whether TableCache is cleared.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Extensions
Imports Aspose.Cells

Namespace Loaders

   ''' <summary>
   ''' Map-Load-Validate Selection List types.
   ''' </summary>
   Friend NotInheritable Class ListLoader
      Inherits DataLoader

#Region "Fields and Types"

      '' Enum - Column
      ''
      Private Enum Column
         CustomID = 0
         Name = 1
         Description = 2
         Type = 3
         Scale = 4
      End Enum 'Column

#End Region 'Fields and Types

#Region "Properties"

      ''' <summary>
      ''' Number of rows imported; rows with a blank custom ID are not counted.
      ''' </summary>
      Private RowCount As Integer

#End Region 'Properties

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

         If RowCount > 0 Then
            LorroZa.Core.Extensions.Cache.TableCache.Instance.Clear()
            Task.LogInfo("Processed {0} Selection Lists.", RowCount)
         End If
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i As Integer = row1 To row2
            ImportRow(i)

            If sw.ElapsedMilliseconds >= 1000 Then
               Task.LogInfo("Processed {0} Selection Lists ...", RowCount)
               sw.Restart()
            End If
         Next
      End Sub

      Private Sub ImportRow(row As Integer)
         Dim cid As String = GetString(row, Column.CustomID, True)
         If cid Is Nothing Then
            Return
         End If

         Dim name As String = GetString(row, Column.Name, True)
         Dim desc As String = GetString(row, Column.Description, True)
         Dim datatype As SelectionListDataType = GetDataType(row)

         Dim scale As Integer = 0
         Dim precision As Integer = 0

         ' Decimal lists get a fixed scale of 28, and the Scale column supplies the precision. A
         ' blank Scale reads as 0 here. Other types pass 0 and 0.
         If datatype = SelectionListDataType.Decimal Then
            scale = 28
            precision = GetInt(row, Column.Scale, 0).Value
         End If

         Dim list As SelectionList = Task.Cache.LoadList(cid)
         If list Is Nothing Then
            list = New SelectionList(datatype, name, desc)
         Else
            DirectCast(list, ElementBase(Of SelectionList, Integer)).Name = name
         End If
         ' Alter runs for new and existing lists alike, so a changed type or scale in the sheet is
         ' applied to a stored list.
         list.Alter(datatype, scale, precision)

         DirectCast(list, ElementWithCustomId(Of SelectionList, Integer)).SetCustomId(cid, True)
         DirectCast(list, PersistableBase(Of SelectionList, Integer)).Persist()

         Task.Cache.AddList(list)
         RowCount += 1
      End Sub

      Protected Overrides Sub OnValidate()
         Using New DataSession
            For row As Integer = 1 To MaxDataRow
               ValidateRow(row)
            Next
         End Using
      End Sub

      Private Sub ValidateRow(row As Integer)
         Dim cid As String = GetCustomID(row, Column.CustomID, False)
         If cid Is Nothing Then
            Return
         End If

         Dim name As String = GetString(row, Column.Name, "Name", 50, True)
         Dim desc As String = GetString(row, Column.Description, "Description", 1000, False)
         Dim datatype As SelectionListDataType = GetDataType(row)

         Dim scale As Integer = 0
         Dim precision As Integer = 0

         If datatype = SelectionListDataType.Decimal Then
            scale = 28
            precision = GetInt(row, Column.Scale, 0).Value
            ' Unlike import, a blank Scale is an error for Decimal lists.
            Dim n As Nullable(Of Integer) = GetInt(row, Column.Scale, Nothing)
            If Not n.HasValue Then
               AddError(row, Column.Scale, "Scale is required!")
            Else
               precision = n.Value
            End If
         End If

         ' Every row that gets past this check registers its custom ID below, so a second row with
         ' the same ID fails here: for rows with IDs A, B, A, only the third reports an error.
         If Task.Cache.IsList(cid) Then
            AddError(row, Column.CustomID, "Custom ID is not unique!")
            Return
         End If

         ' An ID not found in the store is registered as a bare custom ID. A stored list is
         ' registered itself and then checked against the sheet's type and scale.
         Dim list As SelectionList = ElementWithCustomId(Of SelectionList, Integer).Load(cid)
         If list Is Nothing Then
            Task.Cache.AddList(cid)
            Return
         End If

         Task.Cache.AddList(list)

         ' For a Decimal row whose Scale cell holds 4, the check is IsAlterableTo(Decimal, 28, 4).
         If Not list.IsAlterableTo(datatype, scale, precision) Then
            AddError(row, Column.Type, "Cannot change to this Type and/or Scale!")
         End If
      End Sub

      Private Function GetDataType(row As Integer) As SelectionListDataType
         Dim t As SelectionListDataType
         ' Enum.TryParse with ignoreCase True accepts the type name in any letter case. On failure
         ' the error is recorded and t keeps the enum's default value, which callers still use.
         If Not [Enum].TryParse(GetString(row, Column.Type, "Type", Nothing, True), True, t) Then
            AddError(row, Column.Type, "Invalid data type!")
         End If
         Return t
      End Function

#End Region 'Methods

   End Class

End Namespace
