' Loads selection-list items: each row names a parent list by custom ID, gives the item's own
' custom ID, and supplies its label, value and icon. Validation resolves the parent list either
' from the store or from lists already registered in the task cache. It rejects item IDs repeated
' within a list and registers each accepted pair. Import runs ROWS_PER_TX rows per DataSession
' with PutValues after each batch; it updates items the cache can load and otherwise adds new
' items to the parent list's Items. RowCount tracks imported rows for the progress logs and
' decides whether TableCache is cleared at the end.
Imports Sydatra
Imports Sydatra.Data
Imports Sydatra.Data.Criteria

Imports LorroZa.Core
Imports LorroZa.Core.Extensions

Imports Aspose.Cells

Namespace Loaders

   ''' <summary>
   ''' Map-Load-Validate Selection List items.
   ''' </summary>
   Friend NotInheritable Class ListItemLoader
      Inherits DataLoader

#Region "Fields and Types"

      Private Enum Column
         ListCID = 0
         CustomID = 1
         Label = 2
         Value = 3
         Icon = 4
      End Enum

#End Region 'Fields and Types

#Region "Properties"

      ''' <summary>
      ''' Counts rows that reach the end of ImportRow, whether new or updated; rows with a blank
      ''' list or item ID are not counted.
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

         ' The shared table cache is cleared only when at least one item was imported.
         If RowCount > 0 Then
            LorroZa.Core.Extensions.Cache.TableCache.Instance.Clear()
            Task.LogInfo("Processed {0} Selection List Items.", RowCount)
         End If
      End Sub

      Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
         For i As Integer = row1 To row2
            ImportRow(i)

            If sw.ElapsedMilliseconds >= 1000 Then
               Task.LogInfo("Processed {0} Selection List Items ...", RowCount)
               sw.Restart()
            End If
         Next
      End Sub

      Private Sub ImportRow(row As Integer)
         Dim listCid As String = GetCustomID(row, Column.ListCID, False)
         If listCid Is Nothing Then
            Return
         End If

         Dim itemCid As String = GetCustomID(row, Column.CustomID, False)
         If itemCid Is Nothing Then
            Return
         End If

         Dim label As String = GetString(row, Column.Label, True)
         Dim value As String = GetString(row, Column.Value, True)
         Dim icon As String = GetString(row, Column.Icon, True)

         Dim list As SelectionList = Task.Cache.LoadList(listCid)
         Dim item As SelectionListItem = Task.Cache.LoadListItem(listCid, itemCid)
         If item Is Nothing Then
            item = New SelectionListItem(label, value, icon)
            ' New items are attached to the parent list's Items collection; no separate Persist
            ' call is made for them here.
            list.Items.Add(item)
            item.SetCustomId(itemCid, False)
         Else
            item.Label = label
            item.Icon = icon
            item.Value = value
         End If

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
         Dim listCid As String = GetCustomID(row, Column.ListCID, False)
         If listCid Is Nothing Then
            Return
         End If

         Dim itemCid As String = GetCustomID(row, Column.CustomID, False)
         If itemCid Is Nothing Then
            Return
         End If

         Dim label As String = GetString(row, Column.Label, "Label", 100, True)
         Dim value As String = GetString(row, Column.Value, "Value", 250, True)
         Dim icon As String = GetString(row, Column.Icon, "Icon", 50, False)

         Dim list As SelectionList = Task.Cache.LoadList(listCid)
         ' A list missing from the store is still accepted when the task cache knows the custom ID
         ' as a list; otherwise the row fails.
         If list Is Nothing Then
            If Not Task.Cache.IsList(listCid) Then
               AddError(row, Column.ListCID, "Selection List not found!")
               Return
            End If

            If Task.Cache.IsListItem(listCid, itemCid) Then
               AddError(row, Column.CustomID, "Custom ID is not unique!")
               Return
            End If

            Task.Cache.AddListItem(listCid, itemCid)
            Return
         End If

         ' When the list is in the store, an item already stored under that custom ID is
         ' registered in the cache and accepted without a duplicate check.
         Dim item As SelectionListItem = SelectionListItem.Load(list.Id, itemCid)
         If item IsNot Nothing Then
            Task.Cache.AddListItem(item)
            Return
         End If

         ' A new item ID must not have been registered by an earlier row: if two rows give the
         ' same list and item IDs, the first passes and the second fails here.
         If Task.Cache.IsListItem(listCid, itemCid) Then
            AddError(row, Column.CustomID, "Custom ID is not unique!")
            Return
         End If

         Task.Cache.AddListItem(listCid, itemCid)
      End Sub

#End Region 'Methods

   End Class

End Namespace
